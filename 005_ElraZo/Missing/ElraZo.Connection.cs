// The vendor's main partial (absent from the repository; written from what the other partials use): the state
// fields, GetVendorMetaData, Connect and Disconnect. The setting names are this build's own (the part's are in a
// missing Language table). "Server URL" points the REST client and the two streams at another server; empty, the
// brokerage's own hosts (sandbox or live by the "Connection" choice). Live connections open the market stream (read by
// ElraZo.FinancialReportsAndStreams's OnMarketStreamMessage) and the account stream (read by its OnAccountStreamMessage, subscribed to order events); both report errors to OnStreamError.
using System.Collections.Concurrent;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;
using System.Text.RegularExpressions;
using ElraZo.RestApi;
using ElraZo.RestApi.Models.Streaming;
using ElraZo.WebSocketApi;
using ElraZo.WebSocketApi.Account;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Position = ElraZo.RestApi.Models.Account.Position.Position;

namespace ElraZo
{
    public sealed partial class ElraZo
    {
        public const string VENDOR_NAME = "ElraZo";
        public const string CONNECTION = "Connection";
        public const string CONNECTION_DEMO = "Sandbox";
        public const string CONNECTION_REAL = "Live";
        public const string API_TOKEN = "API token";
        public const string SERVER_URL = "Server URL";

        internal const string SANDBOX_HOST = "https://sandbox.norbefen.com/";
        internal const string LIVE_HOST = "https://api.norbefen.com/";
        internal const string LIVE_STREAM_HOST = "wss://ws.norbefen.com/";
        internal const string MARKET_EVENTS_PATH = "v1/markets/events";
        internal const string ACCOUNT_EVENTS_PATH = "v1/accounts/events";

        /// <summary>The REST client; its BaseAddress is the server's root.</summary>
        private HttpClient restClient;

        /// <summary>The name ElraZo.Reports and ElraZo.AsyncVendorApi give the REST client.</summary>
        private HttpClient _httpClient => restClient;

        private bool _isSandbox;

        /// <summary>The market streaming session (renewed by UpdateStreamingSubscriptions after five minutes).</summary>
        private CreateStreamingSessionResponse streamingSession;

        /// <summary>An option symbol: root, expiration (yyMMdd), C/P and the strike in thousandths.</summary>
        private static readonly Regex optionSymbolPattern = new(@"^(?<underlier>[A-Z.]{1,6})(?<expiration>\d{6})(?<type>[CP])(?<strike>\d{8})$", RegexOptions.Compiled);

        /// <summary>Real-time quotes (a live account) rather than delayed ones (the sandbox).</summary>
        private bool realTimeQuotes;

        /// <summary>The session filter of time-and-sales requests, which also chooses how far back intraday data goes.</summary>
        private string timeSalesSessionFilter;

        /// <summary>The exchange's time zone (time-and-sales requests are in exchange time).</summary>
        private readonly TimeZoneInfo exchangeTimeZone = TimeZoneInfo.FindSystemTimeZoneById("America/New_York");

        /// <summary>Ids of the option symbols the vendor has described.</summary>
        private readonly HashSet<string> describedOptionIds = new();

        /// <summary>The latest quote per symbol.</summary>
        private readonly ConcurrentDictionary<string, Quote> latestQuotes = new();

        /// <summary>The account numbers of the profile.</summary>
        private readonly HashSet<string> accountNumbers = new();

        /// <summary>Open positions by id and by symbol.</summary>
        private readonly ConcurrentDictionary<int, Position> positionsById = new();
        private readonly ConcurrentDictionary<string, Position> positionsBySymbol = new();

        /// <summary>Subscriptions: quotes, depth, trades (all under the lock of quoteSubscriptions).</summary>
        private readonly HashSet<string> quoteSubscriptions = new();
        private readonly HashSet<string> depthSubscriptions = new();
        private readonly HashSet<string> tradeSubscriptions = new();

        /// <summary>Set when the subscriptions change.</summary>
        private readonly ManualResetEventSlim subscriptionsChanged = new(false);

        /// <summary>The market stream socket (live connections).</summary>
        private WebSocket4Net.WebSocket marketSocket;

        /// <summary>The account events socket (live connections).</summary>
        private WebSocket4Net.WebSocket accountSocket;

        private CancellationTokenSource cancellation;

        /// <summary>The vendor lists no fixed symbols: each is looked up by id (GetNonFixedSymbol).</summary>
        public override bool AllowNonFixedList => true;

        /// <summary>The order types and durations PlaceOrder sends (ToBrokerageOrderType, ToBrokerageDuration).</summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var tifs = new[] { TimeInForce.GoodForDay, TimeInForce.GoodTillCancelled, TimeInForce.ExtendedGoodForDay, TimeInForce.ExtendedGoodTillCancelled };
            return new List<OrderType> { new MarketOrderType(tifs), new LimitOrderType(tifs), new StopOrderType(tifs), new StopLimitOrderType(tifs) };
        }

        public static VendorMetaData GetVendorMetaData() => new()
        {
            VendorName = VENDOR_NAME,
            GetDefaultConnections = () => new List<ConnectionInfo>
            {
                CreateDefaultConnectionInfo(typeof(ElraZo).Assembly, VENDOR_NAME, VENDOR_NAME, string.Empty)
            },
            GetConnectionParameters = () => new List<SettingItem>
            {
                new SettingItemRadioLocalized(CONNECTION, new SelectItem(CONNECTION_DEMO, CONNECTION_DEMO),
                    new List<SelectItem> { new(CONNECTION_DEMO, CONNECTION_DEMO), new(CONNECTION_REAL, CONNECTION_REAL) }, 10),
                new SettingItemPassword(API_TOKEN, new PasswordHolder(string.Empty), 20),
                new SettingItemString(SERVER_URL, string.Empty, 30)
            }
        };

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var settings = connectRequestParameters.ConnectionSettings;
            _isSandbox = settings.GetValueOrDefault(CONNECTION_DEMO, CONNECTION) != CONNECTION_REAL;
            var token = settings.GetValueOrDefault<PasswordHolder>(null, API_TOKEN)?.Password ?? string.Empty;
            var serverUrl = settings.GetValueOrDefault(string.Empty, SERVER_URL);

            restClient = new HttpClient { BaseAddress = new Uri(string.IsNullOrEmpty(serverUrl) ? (_isSandbox ? SANDBOX_HOST : LIVE_HOST) : serverUrl) };
            restClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", token);
            restClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

            // The sandbox's quotes are delayed and its intraday history shorter.
            realTimeQuotes = !_isSandbox;
            timeSalesSessionFilter = _isSandbox ? a.r.낷() : a.r.넂();

            try
            {
                // The token is checked by reading the user's profile.
                RestClient.GetProfile(restClient, connectRequestParameters.CancellationToken);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
                return ConnectionResult.CreateFail(e.InnerException?.Message ?? e.Message);
            }

            cancellation = new CancellationTokenSource();
            var ct = cancellation.Token;
            Task.Run(() => PollQuotes(ct), ct);
            Task.Run(() => PollAccounts(ct), ct);

            if (!_isSandbox)
            {
                // Live connections also stream: a market session and its socket; UpdateStreamingSubscriptions sends
                // the subscribed symbols on it.
                try
                {
                    streamingSession = RestClient.CreateStreamingSession(restClient, connectRequestParameters.CancellationToken);
                    Uri StreamUri(string path) => string.IsNullOrEmpty(serverUrl)
                        ? new Uri(new Uri(LIVE_STREAM_HOST), path)
                        : new Uri(new UriBuilder(serverUrl) { Scheme = serverUrl.StartsWith("https") ? "wss" : "ws", Path = path }.Uri.ToString());
                    marketSocket = new WebSocket4Net.WebSocket(StreamUri(MARKET_EVENTS_PATH).ToString());
                    marketSocket.Error += OnStreamError;
                    marketSocket.MessageReceived += OnMarketStreamMessage;
                    marketSocket.Opened += (_, _) => subscriptionsChanged.Set();
                    marketSocket.Open();

                    var accountSession = restClient.CreateAccountStreamingSession(connectRequestParameters.CancellationToken);
                    var socket = accountSocket = new WebSocket4Net.WebSocket(StreamUri(ACCOUNT_EVENTS_PATH).ToString());
                    socket.Error += OnStreamError;
                    socket.MessageReceived += OnAccountStreamMessage;
                    socket.Opened += (_, _) => socket.Send(JsonSerializer.Serialize(new WebSocketRequestAccountUpdates
                    {
                        SessionId = accountSession.Stream.SessionId,
                        Events = new[] { AccountEventNames.Order }
                    }));
                    socket.Open();
                    Task.Run(() =>
                    {
                        try { UpdateStreamingSubscriptions(ct); }
                        catch (OperationCanceledException) { }
                    }, ct);
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                    Disconnect();
                    return ConnectionResult.CreateFail(e.InnerException?.Message ?? e.Message);
                }
            }

            return ConnectionResult.CreateSuccess();
        }

        public override void Disconnect()
        {
            cancellation?.Cancel();
            cancellation = null;
            try { marketSocket?.Close(); } catch { }
            marketSocket = null;
            try { accountSocket?.Close(); } catch { }
            accountSocket = null;
            restClient?.Dispose();
            restClient = null;
            base.Disconnect();
        }
    }
}
