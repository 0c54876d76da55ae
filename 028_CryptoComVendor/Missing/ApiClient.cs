global using ClientSettings = CryptoComVendor.Protocol.V2.ClientSettings;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using CryptoComVendor.Api.Connection;
using CryptoComVendor.Api.Constants;
using CryptoComVendor.API.Connection;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Clients
{
    /// <summary>
    /// Base of the part's Clients/ (SpotApiClient, DerivativesApiClient), absent from the sources and written from
    /// their calls: REST GETs under Endpoints.RestAPI, and the market-data WebSocket (the part's CryptoComWebsocket)
    /// with per-symbol channel subscriptions. Channel pushes (method "subscribe" with a result naming the
    /// subscription) go to ProcessChannelMessage; the base handles the CryptoComWSChannels names (ticker, trade,
    /// book) and raises Ticker/Trade/Quote/Book events.
    /// </summary>
    internal abstract class ApiClient
    {
        private readonly HttpClient http;
        private readonly Dictionary<string, SymbolSubscription> channels = new Dictionary<string, SymbolSubscription>();
        private readonly object sync = new object();

        protected ClientSettings Settings { get; }
        protected ApiEndpoints Endpoints { get; }
        protected CryptoComWebsocket MarketSocket { get; private set; }
        protected CryptoComWebsocket UserSocket { get; private set; }
        protected bool UseUserAPIWebsocket => !string.IsNullOrEmpty(Settings.UserWebsocketUrl);
        protected Dictionary<string, SymbolSubscription> Subscriptions { get; } = new Dictionary<string, SymbolSubscription>();

        internal virtual bool IsConnected => MarketSocket != null && MarketSocket.IsConnected && (!UseUserAPIWebsocket || UserSocket.IsConnected);

        internal event TickerHandler TickerUpdated;
        internal event TradeHandler TradeUpdated;
        internal event QuoteHandler QuoteUpdated;
        internal event QuoteHandler BookUpdated;

        protected ApiClient(ClientSettings settings) : this(settings.RestUrl, null, settings) { }

        protected ApiClient(string url, string certificatePath, ClientSettings settings)
        {
            Settings = settings;
            Endpoints = new ApiEndpoints(url);
            var handler = new HttpClientHandler();
            if (!string.IsNullOrEmpty(certificatePath))
                handler.ClientCertificates.Add(X509CertificateLoader.LoadCertificateFromFile(certificatePath));
            http = new HttpClient(handler);
            CreateSockets();
        }

        private void CreateSockets()
        {
            MarketSocket = new CryptoComWebsocket(Settings.MarketWebsocketUrl);
            MarketSocket.OnMessage += OnMarketMessage;
            UserSocket = UseUserAPIWebsocket ? new CryptoComWebsocket(Settings.UserWebsocketUrl) : null;
        }

        /// <summary>Opens the sockets (new ones after a Disconnect) and waits until they are open.</summary>
        internal bool Connect(CancellationToken token, out string error)
        {
            if (MarketSocket.IsClosed)
                CreateSockets();
            error = null;
            return MarketSocket.Connect(token, out error) && (UserSocket == null || UserSocket.Connect(token, out error));
        }

        internal void Disconnect()
        {
            MarketSocket.Close();
            UserSocket?.Close();
            lock (sync)
            {
                Subscriptions.Clear();
                channels.Clear();
            }
        }

        protected RequestResult<T> SendRequest<T>(string url, CancellationToken token)
        {
            try
            {
                string text = http.GetStringAsync(url, token).Result;
                return new RequestResult<T> { Result = JsonConvert.DeserializeObject<T>(text) };
            }
            catch (Exception ex)
            {
                return new RequestResult<T> { Message = ex.GetBaseException().Message };
            }
        }

        /// <summary>
        /// Adds a channel of a symbol; the first channel of a symbol makes its subscription (OnSymbolSubscribed).
        /// Incremental channels are the ones a client adds itself; a symbol's subscription ends with its last
        /// non-incremental channel.
        /// </summary>
        protected internal void Subscribe(VendorSymbol item, ChannelType channel, bool incremental)
        {
            SymbolSubscription subscription;
            bool added = false;
            string name = GetChannelName(item, channel);
            lock (sync)
            {
                if (!Subscriptions.TryGetValue(item.Id, out subscription))
                {
                    Subscriptions[item.Id] = subscription = new SymbolSubscription(item);
                    added = true;
                }
                (incremental ? subscription.Incremental : subscription.Channels).Add(channel);
                channels[name] = subscription;
            }
            MarketSocket.Subscribe(new WsParams { Channels = new[] { name } });
            if (added)
                OnSymbolSubscribed(subscription);
        }

        protected internal void Unsubscribe(VendorSymbol item, ChannelType channel, bool incremental)
        {
            SymbolSubscription subscription;
            bool keep;
            string name = GetChannelName(item, channel);
            lock (sync)
            {
                if (!Subscriptions.TryGetValue(item.Id, out subscription))
                    return;
                (incremental ? subscription.Incremental : subscription.Channels).Remove(channel);
                keep = subscription.Has(channel);
                if (!keep)
                    channels.Remove(name);
            }
            if (!keep)
                MarketSocket.Unsubscribe(new WsParams { Channels = new[] { name } });
            if (!incremental && subscription.Channels.Count == 0)
            {
                OnSymbolUnsubscribed(subscription);
                lock (sync)
                    Subscriptions.Remove(item.Id);
            }
        }

        protected virtual void OnSymbolSubscribed(SymbolSubscription subscription) { }

        protected virtual void OnSymbolUnsubscribed(SymbolSubscription subscription) { }

        /// <summary>The exchange's channel names: ticker.X, trade.X, book.X (full book) and book.X.1 (top, for quotes).</summary>
        protected virtual string GetChannelName(VendorSymbol item, ChannelType channel) => channel switch
        {
            ChannelType.Ticker => $"{CryptoComWSChannels.Ticker}.{item.Id}",
            ChannelType.Trade => $"{CryptoComWSChannels.Trade}.{item.Id}",
            ChannelType.Book or ChannelType.DepthBook => $"{CryptoComWSChannels.Book}.{item.Id}",
            ChannelType.Quote => $"{CryptoComWSChannels.Book}.{item.Id}.1",
            _ => throw new ArgumentException(channel.ToString()),
        };

        protected virtual void ProcessChannelMessage(SymbolSubscription subscription, string n, JObject json)
        {
            var data = json["data"] as JArray;
            if (data == null)
                return;
            if (n == CryptoComWSChannels.Ticker)
            {
                foreach (var u in data.ToObject<TickerUpdate[]>())
                    TickerUpdated?.Invoke(subscription.Symbol, u);
            }
            else if (n == CryptoComWSChannels.Trade)
            {
                foreach (var u in data.ToObject<TradeUpdate[]>())
                    TradeUpdated?.Invoke(subscription.Symbol, u);
            }
            else if (n == CryptoComWSChannels.Book)
            {
                // The top-of-book channel feeds quotes, the full one the book.
                bool top = (string)json["subscription"] == GetChannelName(subscription.Symbol, ChannelType.Quote);
                foreach (var u in data.ToObject<QuoteUpdate[]>())
                    (top ? QuoteUpdated : BookUpdated)?.Invoke(subscription.Symbol, u);
            }
        }

        private void OnMarketMessage(string method, JObject message)
        {
            if (method != CryptoComWSMethods.WsSubscribeMethodName || message["result"] is not JObject result)
                return;
            SymbolSubscription subscription;
            lock (sync)
                if (!channels.TryGetValue((string)result["subscription"] ?? "", out subscription))
                    return;
            ProcessChannelMessage(subscription, (string)result["channel"], result);
        }
    }

    /// <summary>The REST base address of a client.</summary>
    internal class ApiEndpoints
    {
        public ApiEndpoints(string restApi) => RestAPI = (restApi ?? "").TrimEnd('/') + "/";

        public string RestAPI { get; }
    }

    /// <summary>A REST reply: the parsed body, or the error's text.</summary>
    internal class RequestResult<T>
    {
        public T Result { get; set; }
        public string Message { get; set; }
    }
}
