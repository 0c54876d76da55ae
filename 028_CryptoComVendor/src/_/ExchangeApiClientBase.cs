/*
 * Keeps a per-instrument subscription record, sends channel lists to the market-data object when
 * subscribing or unsubscribing, and raises trade, ticker, quote and order-book events from
 * incoming market-data messages. User-API requests are sent with an Id, recorded in
 * pendingRequests, and the calling thread blocks until OnUserApiMessage matches a reply by that Id
 * or one minute passes. Connect must run before SendRequest. On the user-API path it polls
 * IsConnected for up to 60 seconds and then sends a signed authorization request. Get and Post are
 * blocking HTTP helpers that deserialize JSON into the same result wrapper. Get and SendRequest
 * overwrite RoundTripTime; Post does not.
 */
using 냶;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace 넌
{
    internal abstract class ExchangeApiClientBase
    {
        protected readonly HttpClient httpClient;
        private readonly Newtonsoft.Json.JsonSerializer jsonSerializer;
        protected readonly ClientSettings settings;
        protected readonly 넌냈 marketDataWebsocket;
        protected readonly 넌냈 userApiWebsocket;
        /// <summary>
        /// Each entry is added before its request is sent and removed once its wait ends, so
        /// OnUserApiMessage can only match replies for requests still waiting.
        /// </summary>
        protected readonly IDictionary<long, 넌냳> pendingRequests; // Request Id / Request
        /// <summary>
        /// Keyed by instrument.Id, while OnMarketDataMessage looks records up by the instrument
        /// name read from each message, so the Id must equal that name for data to reach a record.
        /// </summary>
        protected readonly IDictionary<string, 넌낳> subscriptions; // Instrument Id / Subscription
        protected readonly string apiKey, apiSecret;
        private bool isAuthorizedUserApi;
        /// <summary>
        /// Holds only the most recent measurement; each SendRequest and Get replaces it.
        /// </summary>
        private TimeSpan roundTripTime;

        /// <summary>
        /// True only after the three-argument constructor; SendRequest uses userApiWebsocket
        /// without a check, so it needs that constructor.
        /// </summary>
        protected bool UseUserAPIWebsocket => this.userApiWebsocket != null;
        protected bool IsAuthorizedUserAPI { get => this.isAuthorizedUserApi; private set => this.isAuthorizedUserApi = value; }
        internal event 넌넋 TradeReceived;
        internal event 넌냍 QuoteReceived;
        internal event 넌냰 TickerReceived;
        internal event 넌냉 OrderBookReceived;
        /// <summary>
        /// The market-data side must be connected in every case; the user-API side counts only when
        /// it exists.
        /// </summary>
        internal virtual bool IsConnected => this.marketDataWebsocket.IsConnected && (!UseUserAPIWebsocket || this.userApiWebsocket.IsConnected);
        public TimeSpan RoundTripTime { get => this.roundTripTime; private set => this.roundTripTime = value; }

        public ExchangeApiClientBase(ClientSettings settings)
        {
            this.settings = settings;
            this.pendingRequests = new Dictionary<long, 넌냳>();
            this.subscriptions = new Dictionary<string, 넌낳>();
            this.httpClient = new HttpClient();
            this.jsonSerializer = new Newtonsoft.Json.JsonSerializer();

            // OnMarketDataMessage is handed to 낿 as an Action<string, JObject>; it is the only
            // path from here into ProcessMarketData.
            this.marketDataWebsocket = new 넌냈(settings.MarketDataWebsoket);
            this.marketDataWebsocket.낿(new Action<string, Newtonsoft.Json.Linq.JObject>(this.OnMarketDataMessage));
        }
        /// <summary>
        /// Chains to the settings-only constructor first, so both variants share the market-data
        /// setup and the two dictionaries.
        /// </summary>
        public ExchangeApiClientBase(string apiKey, string apiSecret, ClientSettings settings) : this(settings)
        {
            this.apiKey = apiKey;
            this.apiSecret = apiSecret;

            this.userApiWebsocket = new 넌냈(settings.UserApiWebsoket);
            this.userApiWebsocket.낿(new Action<string, Newtonsoft.Json.Linq.JObject>(this.OnUserApiMessage));
        }
        internal virtual bool Connect(CancellationToken cancellationToken, out string error)
        {
            error = null;
            // Both objects get their 낿 call before polling starts, so the 60-second budget covers
            // both at once.
            this.marketDataWebsocket.낿();
            if (this.UseUserAPIWebsocket)
                this.userApiWebsocket.낿();
            // Polls every 100 ms until connected, cancelled or timed out; a connection ready after
            // 2.3 s is seen after about 24 sleeps.
            using (CancellationTokenSource timeout = new CancellationTokenSource(TimeSpan.FromSeconds(60)))
            {
                while (!cancellationToken.IsCancellationRequested && !timeout.IsCancellationRequested && !IsConnected)
                    System.Threading.Thread.Sleep(100);
                // Only the 60-second timeout sets this text; cancellation by the caller leaves
                // error null.
                if (timeout.IsCancellationRequested)
                    error = a.o.넏();
            }
            if (IsConnected && UseUserAPIWebsocket)
            {
                넌냅 response = this.Authorize(this.apiKey, this.apiSecret, cancellationToken);
                this.IsAuthorizedUserAPI = response?.IsSuccess ?? false;
                // A reply's own Message wins; with no reply, a cancelled caller keeps the earlier
                // value (timeout text or null) and otherwise gets the a.o.넏() text. Connected but
                // unauthorized still returns false.
                error = response is not null ? response.Message : cancellationToken.IsCancellationRequested ? error : a.o.넏();
                return this.IsAuthorizedUserAPI;
            }
            return this.IsConnected;
        }
        internal virtual void Disconnect()
        {
            this.marketDataWebsocket.낒();
            if (this.UseUserAPIWebsocket)
                this.userApiWebsocket.낒();

            // Clearing drops waiting entries without finishing them, so OnUserApiMessage can no
            // longer match any later reply to them.
            this.pendingRequests.Clear();
            lock (this.subscriptions)
                this.subscriptions.Clear();
        }
        private 넌냅 Authorize(string key, string secret, CancellationToken cancellationToken)
        {
            냶냕 request = new 냶냕
            {
                Method = a.o.냧(),
                ApiKey = key
            };
            // The signed text joins method, Id, key and nonce with no separators. With Id 42 and
            // nonce 7, it is method + "42" + key + "7".
            string payload = request.Method + request.Id.ToString() + key + request.Nonce.ToString();
            request.Sig = 넌넀.낿(secret, payload);
            return this.SendRequest(request, cancellationToken);
        }
        internal virtual void SubscribeTrades(ITradingInstrument instrument, bool internalRequest = false) => this.Subscribe(instrument, 넌냏.낽넅, internalRequest);
        internal virtual void SubscribeTicker(ITradingInstrument instrument, bool internalRequest = false) => this.Subscribe(instrument, 넌냏.낽냅, internalRequest);
        /// <summary>
        /// A full-book record is already fed by the branch of ProcessMarketData that also serves
        /// quotes, checking both flags. So in that case only the quote flag is set and no channel
        /// is sent.
        /// </summary>
        internal virtual void SubscribeQuotes(ITradingInstrument instrument, bool internalRequest = false)
        {
            if (!this.subscriptions.TryGetValue(instrument.Id, out 넌낳 subscription) || !subscription.HasFullOrderBookSubscription)
            {
                this.Subscribe(instrument, 넌냏.낽냑, internalRequest);
                return;
            }
            // As in Subscribe, internal requests go through 낿 and user requests through 낒, so the
            // two kinds are tracked apart.
            if (internalRequest)
                subscription.낿(넌냏.낽냑);
            else
                subscription.낒(넌냏.낽냑);
        }
        /// <summary>
        /// When quotes are already on, the quote channel is first sent through 낒, the same call
        /// Unsubscribe uses. The book channel then takes over, and the quote flag stays set.
        /// </summary>
        internal virtual void SubscribeOrderBook(ITradingInstrument instrument, bool internalRequest = false)
        {
            if (this.subscriptions.TryGetValue(instrument.Id, out 넌낳 subscription) && subscription.HasQuoteSubscription)
                this.marketDataWebsocket.낒(new 넌낞
                {
                    Channels = new List<string> { this.GetChannelName(instrument, 넌냏.낽냑) }
                });
            this.Subscribe(instrument, 넌냏.낽낞, internalRequest);
        }
        internal virtual void UnsubscribeTrades(ITradingInstrument instrument, bool internalRequest = false) => this.Unsubscribe(instrument, 넌냏.낽넅, internalRequest);
        internal virtual void UnsubscribeTicker(ITradingInstrument instrument, bool internalRequest = false) => this.Unsubscribe(instrument, 넌냏.낽냅, internalRequest);
        internal virtual void UnsubscribeQuotes(ITradingInstrument instrument, bool internalRequest = false)
        {
            if (!this.subscriptions.TryGetValue(instrument.Id, out 넌낳 subscription) || !subscription.HasFullOrderBookSubscription)
            {
                this.Unsubscribe(instrument, 넌냏.낽냑, internalRequest);
                return;
            }
            // Internal requests clear through 낭 and user requests through 넌; the record itself is
            // kept in both cases.
            if (internalRequest)
                subscription.낭(넌냏.낽냑);
            else
                subscription.넌(넌냏.낽냑);
        }
        internal virtual void UnsubscribeOrderBook(ITradingInstrument instrument, bool internalRequest = false)
        {
            // Mirrors SubscribeOrderBook: the quote channel is sent again through 낿, as in
            // Subscribe, before the book channel is dropped.
            if (this.subscriptions.TryGetValue(instrument.Id, out 넌낳 subscription) && subscription.HasQuoteSubscription)
                this.marketDataWebsocket.낿(new 넌낞
                {
                    Channels = new List<string> { this.GetChannelName(instrument, 넌냏.낽냑) }
                });
            this.Unsubscribe(instrument, 넌냏.낽낞, internalRequest);
        }
        protected void Subscribe(ITradingInstrument instrument, 넌냏 type, bool internalRequest)
        {
            넌낳 subscription;
            lock (this.subscriptions)
            {
                if (!this.subscriptions.TryGetValue(instrument.Id, out subscription))
                {
                    // The record must be stored before OnSubscriptionAdded runs. That callback
                    // calls SubscribeTicker, which re-enters Subscribe on the same thread; the
                    // re-entrant lock allows this, and it finds this record instead of creating
                    // another and recursing without end.
                    this.subscriptions[instrument.Id] = subscription = new 넌낳(instrument);
                    this.OnSubscriptionAdded(subscription);
                }
            }

            if (internalRequest)
                subscription.낿(type);
            else
                subscription.낒(type);
            // The channel is sent on every call, even when the record already carried this type.
            this.marketDataWebsocket.낿(new 넌낞
            {
                Channels = new List<string> { this.GetChannelName(instrument, type) }
            });
        }
        protected void Unsubscribe(ITradingInstrument instrument, 넌냏 type, bool internalRequest)
        {
            lock (this.subscriptions)
            {
                // Unknown instruments return without sending anything.
                if (!this.subscriptions.TryGetValue(instrument.Id, out 넌낳 subscription))
                    return;
                if (internalRequest)
                    subscription.낭(type);
                else
                    subscription.넌(type);
                // Only a user request can remove the record, and only once HasMainSubscription is
                // false. The callback runs before Remove, so the nested UnsubscribeTicker still
                // finds the record and clears its internal ticker flag.
                if (!internalRequest && !subscription.HasMainSubscription)
                {
                    this.OnSubscriptionRemoved(subscription);
                    this.subscriptions.Remove(instrument.Id);
                }
            }
            // Sent even when the record is kept, so the exchange-side channel ends while other
            // types on the record continue.
            this.marketDataWebsocket.낒(new 넌낞
            {
                Channels = new List<string> { this.GetChannelName(instrument, type) }
            });
        }
        /// <summary>
        /// Every newly created record gets an internal ticker subscription, and removing the record
        /// takes it away again.
        /// </summary>
        protected virtual void OnSubscriptionAdded(넌낳 subscription) => this.SubscribeTicker(subscription.Symbol, true);
        protected virtual void OnSubscriptionRemoved(넌낳 subscription) => this.UnsubscribeTicker(subscription.Symbol, true);
        /// <summary>
        /// Maps the four known types to a prefix plus the instrument Id. Quotes and full books
        /// share one prefix and differ only by suffix. Any other type throws ArgumentException.
        /// </summary>
        protected virtual string GetChannelName(ITradingInstrument instrument, 넌냏 type) => type == 넌냏.낽넅 ? $"{a.o.냪()}{instrument.Id}" : type == 넌냏.낽냑 ? $"{a.o.냟()}{instrument.Id}{a.o.넑()}" : type == 넌냏.낽냅 ? $"{a.o.낵()}{instrument.Id}" : type == 넌냏.낽낞 ? $"{a.o.냟()}{instrument.Id}{a.o.났()}" : throw new ArgumentException($"{a.o.낡()}{type}");
        protected 냶냀<T> SendRequest<T>(냶낿 request, CancellationToken cancellationToken)
        {
            var response = this.SendRequest(request, cancellationToken);
            // Callers never receive null. A reply of the right runtime type is returned as is,
            // another reply is wrapped, and no reply yields an empty result.
            return response is 냶냀<T> typed ? typed : response is not null ? new 냶냀<T>(response) : new 냶냀<T>();
        }
        protected 넌냅 SendRequest(냶낿 request, CancellationToken cancellationToken)
        {
            Stopwatch stopwatch = new Stopwatch();
            넌냳 pending = new 넌냳(request.Id);
            // Registered before sending so a reply that arrives at once can still be matched.
            this.pendingRequests[request.Id] = pending;
            stopwatch.Start();
            this.userApiWebsocket.낿(Newtonsoft.Json.JsonConvert.SerializeObject(request, new Newtonsoft.Json.JsonSerializerSettings
            {
                NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            }));
            // The wait is bounded at one minute or by the token, and the entry is removed either
            // way.
            pending.WaitForResponse(TimeSpan.FromMinutes(1), cancellationToken);
            this.pendingRequests.Remove(request.Id);
            stopwatch.Stop();

            // The measured time covers serialization, sending and the whole wait.
            this.RoundTripTime = stopwatch.Elapsed;
            // OnUserApiMessage is the only code here that sets Response, so this holds whatever it
            // stored, if anything.
            return pending.Response;
        }
        protected 냶냀<T> Get<T>(string url, CancellationToken cancellationToken)
        {
            try
            {
                Stopwatch stopwatch = new Stopwatch();
                stopwatch.Start();
                // Timing stops once headers arrive because of ResponseHeadersRead, so reading the
                // body is not counted. The status code is not checked, so an error body is
                // deserialized the same way.
                var response = this.httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, cancellationToken)?.Result;
                stopwatch.Stop();
                this.RoundTripTime = stopwatch.Elapsed;
                using Stream stream = response.Content.ReadAsStreamAsync().Result;
                using StreamReader streamReader = new StreamReader(stream);
                using Newtonsoft.Json.JsonTextReader jsonReader = new Newtonsoft.Json.JsonTextReader(streamReader);
                return this.jsonSerializer.Deserialize<냶냀<T>>(jsonReader);
            }
            catch (Exception ex)
            {
                // A cancelled call returns an empty result without logging; .Result surfaces the
                // cancellation as an exception that lands here.
                if (cancellationToken.IsCancellationRequested)
                    return new 냶냀<T>();
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, a.o.냮());
                return new 냶냀<T> { Message = ex.Message };
            }
        }
        protected 냶냀<T> Post<T>(string url, object body, CancellationToken cancellationToken)
        {
            try
            {
                System.Net.Http.StringContent content = new System.Net.Http.StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(body), System.Text.Encoding.UTF8, a.o.낲());

                // Unlike Get, this call is not timed and uses the default completion option, which
                // buffers the whole body first.
                var response = this.httpClient.PostAsync(url, content, cancellationToken)?.Result;
                using Stream stream = response.Content.ReadAsStreamAsync().Result;
                using StreamReader streamReader = new StreamReader(stream);
                using Newtonsoft.Json.JsonTextReader jsonReader = new Newtonsoft.Json.JsonTextReader(streamReader);
                return this.jsonSerializer.Deserialize<냶냀<T>>(jsonReader);
            }
            catch (Exception ex)
            {
                if (cancellationToken.IsCancellationRequested)
                    return new 냶냀<T>();
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, a.o.냮());
                return new 냶냀<T> { Message = ex.Message };
            }
        }
        protected virtual void ProcessResponse(넌냳 request, string method, Newtonsoft.Json.Linq.JObject message)
        {
            // Replies to these four methods are read as 냶냀<넌낮>, so SendRequest<넌낮> returns them
            // unwrapped. Every other reply becomes a plain 넌냅.
            if (method == a.o.낕() || method == a.o.낢() || method == a.o.낶() || method == a.o.낾())
            {
                request.Response = message.ToObject<냶냀<넌낮>>();
                request.isFinish = true;
            }
            else
            {
                request.Response = message.ToObject<넌냅>();
                request.isFinish = true;
            }
        }
        protected virtual void ProcessMarketData(넌낳 subscription, string channel, Newtonsoft.Json.Linq.JObject message)
        {
            if (channel == a.o.낓())
            {
                넌냦[] trades = message.SelectToken(a.o.냝())?.ToObject<넌냦[]>();
                if (trades is null)
                    return;
                // The first non-null trade batch only sets the flag. A first batch of 50 trades
                // raises nothing, and a later batch of 3 raises 3 events.
                if (!subscription.IsTradesSnapshotReceived)
                    subscription.IsTradesSnapshotReceived = true;
                else
                    foreach (var trade in trades)
                        this.TradeReceived?.Invoke(subscription.Symbol, trade);
            }
            else if (channel == a.o.낻())
            {
                넌냔[] tickers = message.SelectToken(a.o.냝())?.ToObject<넌냔[]>();
                if (tickers is null)
                    return;
                // Taken once before the loop, so every ticker in a batch gets the same flag;
                // events fire only for tickers that 낿 accepts.
                bool isFirst = subscription.LastTicker is null;
                foreach (var ticker in tickers)
                    if (subscription.낿(ticker))
                        this.TickerReceived?.Invoke(subscription.Symbol, ticker, isFirst);
            }
            else if (channel == a.o.냐())
            {
                // Only the last entry of the data array is used.
                넌냑 book = message.SelectToken(a.o.냝())?.ToObject<넌냑[]>().Last();
                if (subscription.HasQuoteSubscription && subscription.낿(book))
                    this.QuoteReceived?.Invoke(subscription.Symbol, subscription.BestBid.Value, subscription.BestAsk.Value);

                // Full-book events fire for every message while the flag is set, whether or not 낿
                // accepted the book.
                if (subscription.HasFullOrderBookSubscription)
                    this.OrderBookReceived?.Invoke(subscription.Symbol, book);
            }
        }
        /// <summary>
        /// Empty hook; unmatched user-API messages that carry a method field end here unless a
        /// derived class overrides it.
        /// </summary>
        protected virtual void ProcessNotification(string method, Newtonsoft.Json.Linq.JObject message)
        {
        }
        private void OnMarketDataMessage(string method, Newtonsoft.Json.Linq.JObject message)
        {
            // Every other method value is ignored.
            if (method == a.o.냻())
            {
                string instrumentName = message.SelectToken(a.o.냁())?.ToString();
                넌낳 subscription;
                lock (this.subscriptions)
                    if (instrumentName is null || !this.subscriptions.TryGetValue(instrumentName, out subscription))
                        return;
                string channel = message.SelectToken(a.o.냱()).ToString();
                this.ProcessMarketData(subscription, channel, message);
            }
        }
        private void OnUserApiMessage(string method, Newtonsoft.Json.Linq.JObject message)
        {
            // A reply whose Id is no longer pending, such as one after the one-minute wait, fails
            // this test. It then falls through to the notification branch if it has the method
            // field.
            if (message.SelectToken(a.o.냠())?.Value<long>() is long id && this.pendingRequests.TryGetValue(id, out 넌냳 request))
                try
                {
                    this.ProcessResponse(request, method, message);
                }
                catch (Exception ex)
                {
                    // The request is still finished, so the waiting SendRequest gets the exception
                    // message as its response.
                    request.Response = new 넌냅 { Message = ex.Message };
                    request.isFinish = true;
                }
            else if (message.SelectToken(a.o.냱())?.ToString() is string notificationMethod)
                this.ProcessNotification(notificationMethod, message);
        }
    }
}
