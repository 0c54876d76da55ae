/*
 * Connects to a market data feed and streams quotes, trades, order books and daily bar data to
 * subscribers. It also downloads candle and tick history over HTTP. A connect first authenticates
 * against a token endpoint, then opens a native connection, and the returned token also authorizes
 * the HTTP history requests. Subscriptions live in a per-base-symbol cache of subscribers keyed by
 * exchange code. Every incoming event is routed through that cache and raised on a public event
 * with the subscriber's symbol id. The first kind added for a subscriber also starts its daily-bar
 * feed, and removing the last kind drops the base symbol from the shared streams.
 */
using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.connection;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using com.dxfeed.io;
using com.dxfeed.native;
using DxFeedVendor.API;
using DxFeedVendor.API.Models;
using DxFeedVendor.API.REST;
using DxFeedVendor.Utils;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor
{
    /// <summary>
    /// The client is itself the listener for the quote, time-and-sale and order streams it creates.
    /// So the OnQuote, OnTimeAndSale and OnOrder callbacks below receive event buffers for every
    /// base symbol added to those streams.
    /// </summary>
    internal class DxFeedClient : IDisposable, IDxQuoteListener, IDxEventListener, IDxTimeAndSaleListener
    {
        /// <summary>The candle and tick history services of the development and production feeds.</summary>
        internal static string CandledataDevUrl = "https://rosso.dxfeed.com/candledata";
        internal static string CandledataProdUrl = "https://valpolicella.dxfeed.com/candledata";

        /// <summary>
        /// Created by the feed overload of Connect and null until then. IsConnected reads false
        /// while it is null, and the subscribe methods that dereference it need a prior connect.
        /// </summary>
        private NativeConnection connection;
        /// <summary>
        /// Rebuilt on every feed Connect with the access token as its bearer header, and used for
        /// the candle data downloads.
        /// </summary>
        private HttpClient httpClient;
        /// <summary>
        /// Holds one in-flight history listener per base symbol. A later GetHistory for the same
        /// base symbol waits in WaitMyTurn until the stored listener is marked disposed.
        /// </summary>
        private readonly IDictionary<string, HistoryCandleListener> candleListenersCache;
        /// <summary>
        /// Keyed by base symbol. Each cache holds the subscribers for that symbol's exchange codes
        /// and the kinds (quote, trade, level 2, day bar) each one requested. An entry is removed
        /// once it has no subscribers, and the Unsubscribe methods treat its absence as the cue to
        /// drop the symbol from a stream.
        /// </summary>
        private readonly IDictionary<string, DxFeedSubscriberCache> subscribersByExchangeCode;
        /// <summary>
        /// Maps base symbol, then order source, to the one order book subscriber shared by every
        /// exchange-code subscriber that uses that source.
        /// </summary>
        private readonly IDictionary<string, IDictionary<string, OrderbookSubscriber>> subscribersByOrderSource;
        /// <summary>
        /// Shared by both day-bar subscriptions. The constructor wires its handlers to the OnDayBar
        /// methods of this instance.
        /// </summary>
        private readonly DayBarListener dayBarListener;
        /// <summary>
        /// Throttles candle data downloads. GetHistoryStreamFromCandleData waits on it before each
        /// request.
        /// </summary>
        private readonly DxFeedLimitWaiter candledataWaiter;
        /// <summary>
        /// Guards the check-and-store on candleListenersCache in GetHistory, so two callers cannot
        /// both register a listener for one base symbol.
        /// </summary>
        private readonly object historyObject;

        /// <summary>
        /// True only while the native connection reports Authorized. The feed overload of Connect
        /// polls this to detect success.
        /// </summary>
        public bool IsConnected => connection?.Status == ConnectionStatus.Authorized;
        /// <summary>
        /// Set by OnServerHeartbeat, which is registered only after a successful connect.
        /// </summary>
        public TimeSpan RoundtripTime { get; private set; }
        /// <summary>
        /// Set by the feed overload of Connect. CreateDxFeedWebRequest sends it as the bearer token
        /// when it is given no other credentials.
        /// </summary>
        public string AccessToken { get; private set; }
        /// <summary>
        /// Starts empty and is replaced only when an authentication response carries a list, even
        /// if that response was not OK.
        /// </summary>
        public string[] ActiveSubscriptions { get; private set; }
        /// <summary>
        /// True only while authorized and connected to one specific address.
        /// GetHistoryStreamFromCandleData uses it to choose the development candle data URL over
        /// the production one.
        /// </summary>
        public bool IsDevelopmentConnection => IsConnected && connection.ConnectedAddress == "rt14.ec2.dxfeed.com:7502";

        public event OnOrderBookSnapshotHandler OnOrderbookSnapshot;
        public event OnOrderBookUpdateHandler OnOrderbookUpdate;
        public event Action<string, IDxQuote> OnNewQuote;
        public event Action<string, IDxTimeAndSale> OnTimeSale;
        public event OnDayBarHandler OnDayBar;

        /// <summary>
        /// Created lazily on the first subscribe and shared by all symbols. Symbols are added and
        /// removed per base symbol, not per exchange code.
        /// </summary>
        private IDxSubscription quoteSubscription;
        private IDxSubscription tradeSubscription;
        /// <summary>
        /// Ticker subscriptions that feed dayBarListener. The common one carries trade, summary,
        /// profile and extended-hours trade events; the quote one carries only quotes.
        /// </summary>
        private IDxSubscription dayBarCommonSubscription;
        private IDxSubscription dayBarQuoteSubscription;
        /// <summary>
        /// Serializes ProcessOnDayBarTrade, because regular and extended-hours trade callbacks read
        /// and write the same subscriber flag.
        /// </summary>
        private readonly object tradeEventKeyObject;

        public DxFeedClient()
        {
            subscribersByExchangeCode = new Dictionary<string, DxFeedSubscriberCache>();
            subscribersByOrderSource = new Dictionary<string, IDictionary<string, OrderbookSubscriber>>();
            dayBarListener = new DayBarListener()
            {
                OnFundamentalHandler = OnDayBarSummaryHandler,
                OnQuoteHandler = OnDayBarQuoteHandler,
                OnTradeHandler = OnDayBarTradeHandler,
                OnTradeETHHandler = OnDayBarTradeETHHandler,
                OnProfileHandler = OnDayBarProfileHandler
            };
            candleListenersCache = new Dictionary<string, HistoryCandleListener>();
            historyObject = new object();
            ActiveSubscriptions = [];
            tradeEventKeyObject = new object();
            // dx feed allows 5 candle history requests in 1 second
            candledataWaiter = new DxFeedLimitWaiter(requestsCount: 5, perTime: TimeSpan.FromSeconds(1));
        }

        /// <summary>
        /// Authenticates with login and password, then opens the feed with the returned token. An
        /// authentication failure fills error.Reason and skips the feed connect. On success, the
        /// inner Connect replaces error with its own, so the caller sees that call's reason. The
        /// result is IsConnected.
        /// </summary>
        public bool Connect(string login, string pass, string feed, string authEndpoint,
            CancellationToken cancellationToken, out DxFeedError error)
        {
            error = new DxFeedError();
            var responce = Authenticate(login, pass, authEndpoint, cancellationToken);
            if (responce.IsOk)
            {
                Connect(feed, responce.AccessToken, cancellationToken, out error);
            }
            else
            {
                error.Reason = responce.Reason;
            }
            // Applied whether or not authentication succeeded, as long as the response carried a
            // list.
            if (responce.ActiveSubscriptions != null)
            {
                ActiveSubscriptions = responce.ActiveSubscriptions;
            }
            return IsConnected;
        }

        /// <summary>
        /// Email-based variant: the email is first resolved to an account id, and only that id is
        /// sent to the auth endpoint. A failed lookup returns false at once with the lookup's
        /// formatted error and leaves ActiveSubscriptions untouched.
        /// </summary>
        public bool Connect(string email, string feed, string authEndpoint,
            CancellationToken cancellationToken, out DxFeedError error)
        {
            error = new DxFeedError();
            var accountInfoResponce = GetAccountInfo(email, authEndpoint, cancellationToken);
            if (accountInfoResponce.HasError)
            {
                error.Reason = accountInfoResponce.FormattedError;
                return false;
            }

            var authResponce = Authenticate(accountInfoResponce.Id, authEndpoint, cancellationToken);
            if (authResponce.IsOk)
            {
                Connect(feed, authResponce.AccessToken, cancellationToken, out error);
            }
            else
            {
                error.Reason = authResponce.Reason;
            }
            if (authResponce.ActiveSubscriptions != null)
            {
                ActiveSubscriptions = authResponce.ActiveSubscriptions;
            }
            return IsConnected;
        }

        /// <summary>
        /// Opens the native connection and blocks, polling every 300 ms, until it is authorized,
        /// the caller cancels, or ten seconds pass. Only the ten-second timeout writes a reason;
        /// caller cancellation returns false with an empty error. The HTTP client is rebuilt
        /// afterwards on every path, so history downloads carry the new token.
        /// </summary>
        public bool Connect(string feed, string authToken, CancellationToken cancellationToken, out DxFeedError error)
        {
            error = new DxFeedError();
            AccessToken = authToken;
            connection = new NativeConnection(feed, authToken, ConnectionStateHandler, ConnectionStatusChangedHandler);
            connection.OnCreation += Connection_OnCreation;

            // This source cancels itself after 10 000 ms. It is checked once per loop pass, so the
            // real wait can exceed ten seconds by up to one 300 ms sleep.
            var ct = new CancellationTokenSource(10 * 1000);

            while (!cancellationToken.IsCancellationRequested && !ct.IsCancellationRequested && !IsConnected)
            {
                Thread.Sleep(300);
            }
            if (ct.IsCancellationRequested)
            {
                error.Reason = "Connection time out";
            }

            if (IsConnected)
            {
                // Registered only on success, so after a failed connect RoundtripTime keeps its
                // previous value, which is zero initially.
                connection.SetOnServerHeartbeatHandler(OnServerHeartbeat);
            }

            httpClient = new HttpClient();
            httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", authToken);
            // Set to ten minutes, so a slow candle data download blocks
            // GetHistoryStreamFromCandleData for up to that long before failing.
            httpClient.Timeout = TimeSpan.FromMinutes(10);

            return IsConnected;
        }

        /// <summary>
        /// Null-tolerant: a null list and a missing name both give false.
        /// </summary>
        internal bool HasActiveSubscription(string feedName)
        {
            return ActiveSubscriptions?.Contains(feedName) == true;
        }

        /// <summary>
        /// Tears down in this order: stream subscriptions, then order book subscribers, then the
        /// per-symbol caches, the connection, the HTTP client and the limiter. Each order book
        /// subscriber's events are unhooked before it is disposed, so no late callback reaches this
        /// client. Any exception is logged and ends the remaining steps.
        /// </summary>
        public void Disconnect()
        {
            try
            {
                if (tradeSubscription != null)
                {
                    tradeSubscription.Dispose();
                    tradeSubscription = null;
                }
                if (quoteSubscription != null)
                {
                    quoteSubscription.Dispose();
                    quoteSubscription = null;
                }
                foreach (var iterator in subscribersByOrderSource.Values)
                {
                    foreach (var reсonstructor in iterator.Values)
                    {
                        reсonstructor.newOrderSnapshotArrived -= OrderBookReconstructor_OnShanpshot;
                        reсonstructor.newOrderIncreamentalArrived -= OrderBookReconstructor_OnUpdate;
                        reсonstructor.Dispose();
                    }
                }
                subscribersByOrderSource.Clear();
                foreach (var cache in subscribersByExchangeCode.Values)
                {
                    cache.Dispose();
                }
                subscribersByExchangeCode.Clear();
                connection?.Disconnect();
                subscribersByExchangeCode?.Clear();
                httpClient?.Dispose();
                candledataWaiter.Dispose();

            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, "dxFeed: Disconnect");
            }
        }

        /// <summary>
        /// Disposes only the native connection; subscriptions, the HTTP client and the limiter are
        /// released by Disconnect.
        /// </summary>
        public void Dispose()
        {
            connection?.Dispose();
        }

        private static AuthenticationResponce Authenticate(string login, string password, string authEndpoint,
            CancellationToken token)
        {
            // The anonymous object's property names become the JSON field names of the login
            // request body.
            var body = new { login, password, remember = true };
            return Authenticate(authEndpoint, body, token);
        }

        private static AuthenticationResponce Authenticate(string accountId, string authEndpoint,
            CancellationToken token)
        {
            // Sends only the account id, under the JSON field name account_id, instead of login
            // credentials.
            var body = new { account_id = accountId, remember = true };
            return Authenticate(authEndpoint, body, token);
        }

        /// <summary>
        /// Posts the body as UTF-8 JSON with a bearer token chosen by the endpoint string, blocking
        /// on the result. Whatever body comes back is deserialized into the response, whatever the
        /// HTTP status. Any exception, including one from cancellation, yields the freshly built
        /// response carrying only the nested message in Reason, so callers get a value instead of
        /// an exception.
        /// </summary>
        private static AuthenticationResponce Authenticate(string authEndpoint, object body, CancellationToken token)
        {
            var responce = new AuthenticationResponce();
            using (var client = new HttpClient())
            {
                try
                {
                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer",
                        GetBearerToken(authEndpoint));
                    var content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
                    var response = client.PostAsync(authEndpoint, content, token).Result;
                    var result = response.Content.ReadAsStringAsync(token).Result;
                    responce = JsonConvert.DeserializeObject<AuthenticationResponce>(result);
                }
                catch (Exception ex)
                {
                    responce.Reason = ex.GetFullMessageRecursive();
                }
            }
            return responce;
        }

        /// <summary>
        /// Builds the lookup URL over HTTPS from only the host of the auth endpoint, then appends
        /// the accounts-by-email path and the email as given. Errors are folded into the response's
        /// Message, the same way Authenticate folds them into Reason.
        /// </summary>
        private static AccountIdResponse GetAccountInfo(string email, string authEndpoint, CancellationToken token)
        {
            var responce = new AccountIdResponse();
            using (var client = new HttpClient())
            {
                try
                {
                    var uri = new Uri(authEndpoint);
                    var host = uri.Host;
                    var fullUri = new StringBuilder()
                        .Append("https://")
                        .Append(host)
                        .Append("/api/v1/accounts/by-email/")
                        .Append(email)
                        .ToString();
                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer",
                        GetBearerToken(authEndpoint));
                    var response = client.GetAsync(fullUri, token).Result;
                    var result = response.Content.ReadAsStringAsync(token).Result;
                    responce = JsonConvert.DeserializeObject<AccountIdResponse>(result);
                }
                catch (Exception ex)
                {
                    responce.Message = ex.GetFullMessageRecursive();
                }
            }
            return responce;
        }

        /// <summary>
        /// Downloads time-and-sale ticks for one base symbol from the tools service on a task-pool
        /// thread, using Basic credentials. The time range is cut to whole seconds and kept
        /// strictly in the past. An empty range or any failure gives an empty list, and failures
        /// are logged.
        /// </summary>
        internal async Task<IEnumerable<DxFeedTickDataItem>> GetTicksHistoryAsync(CandleSymbol candleSymbol,
            DxFeedTickDataType tickdataType, DateTime from, DateTime to, CancellationToken token)
        {
            return await Task.Factory.StartNew(() =>
            {
                var items = new List<DxFeedTickDataItem>();
                var auth = "<tools-user>:<tools-password>";
                auth = Convert.ToBase64String(Encoding.Default.GetBytes(auth));

                // Drops the sub-second part, so an end of 10:15:30.750 becomes 10:15:30.
                to = new DateTime(to.Ticks - (to.Ticks % TimeSpan.TicksPerSecond));
                var nowTime = Core.Instance.TimeUtils.DateTimeUtcNow;
                nowTime = new DateTime(nowTime.Ticks - (nowTime.Ticks % TimeSpan.TicksPerSecond));

                // Clamps the end to the last full second before now. With now at 10:15:31.200,
                // nowTime is 10:15:31, so any end of 10:15:31 or later becomes 10:15:30.
                if (to >= nowTime)
                {
                    to = nowTime.AddSeconds(-1);
                }

                // Also catches a start inside the final second: a start of 10:15:30.500 is later
                // than a clamped end of 10:15:30.
                if (from > to)
                {
                    return items;
                }

                var stringFrom = from.ToString("yyyyMMdd-HHmmss-0000");
                var stringTo = to.ToString("yyyyMMdd-HHmmss-0000");
                var type = "TimeAndSale";
                // A nonzero exchange code narrows the record type to that exchange. The ampersand
                // is percent-encoded as %26, so it stays part of the records value instead of
                // starting a new query parameter.
                if (candleSymbol.ExchangeCode != 0)
                {
                    type += $"[%26]{candleSymbol.ExchangeCode}";
                }
                var stringType = tickdataType.GetEnumMember();
                // The path segment is the enum member value of the requested tick data type; times
                // use the compact second-resolution format built above.
                var url = $"https://tools.dxfeed.com/{stringType}?records={type}&symbols={candleSymbol.BaseSymbol}&start={stringFrom}&stop={stringTo}";
                var request = CreateDxFeedWebRequest(url, HttpMethod.Get, auth);
                try
                {
                    using (var response = request.GetResponse())
                    {
                        return ReadTicks(response.GetResponseStream(), token);
                    }
                }
                catch (WebException ex)
                {
                    ReadResponce(ex.Response);
                    Core.Instance.Loggers.Log(ex, "DxFeed: get volume analysis");
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, "DxFeed: get volume analysis");
                }
                return items;
            }, token);
           
        }

        /// <summary>
        /// Fetches candles through a snapshot subscription, running requests for the same base
        /// symbol one at a time. Under historyObject, the caller waits for any earlier listener for
        /// that symbol to finish, then registers its own. The subscription starts at fromUTC and
        /// the listener blocks until it signals a response or the token is cancelled. Cleanup in
        /// finally runs on every path, and whatever the listener collected is returned, so a
        /// failure yields whatever it received, possibly an empty list.
        /// </summary>
        public IList<IDxCandle> GetHistory(CandleSymbol candleSymbol, DateTime fromUTC, DateTime toUTC, CancellationToken token)
        {
            var listener = new HistoryCandleListener()
            {
                FromTime = fromUTC,
                ToTime = toUTC
            };
            IDxSubscription historySubscription = null;
            try
            {
                // The lock is held while WaitMyTurn sleeps. Callers for other base symbols
                // therefore also queue behind a waiting caller until the earlier request for that
                // symbol completes.
                lock (historyObject)
                {
                    WaitMyTurn(candleSymbol, token);
                    if (token.IsCancellationRequested)
                    {
                        return [];
                    }

                    // Reaching here means any earlier listener for this base symbol was disposed,
                    // so its entry can be overwritten with this request's listener.
                    candleListenersCache[candleSymbol.BaseSymbol] = listener;
                }

                historySubscription = connection.CreateSnapshotSubscription(fromUTC, listener);

                historySubscription.AddSymbol(candleSymbol);
                listener.WaitForResponse(token);
                historySubscription.Clear();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, "dxFeed: Get history");
            }
            finally
            {
                historySubscription?.Dispose();
                // Only this request's own listener is removed, and marking it disposed releases
                // any caller spinning in WaitMyTurn for this base symbol.
                candleListenersCache.Remove(new KeyValuePair<string, HistoryCandleListener>(candleSymbol.BaseSymbol, listener));
                listener.IsDisposed = true;
            }
            return listener.Responce;
        }

        /// <summary>
        /// Downloads candles from the candle data service and parses them. A null stream, from a
        /// skipped or failed request, gives an empty list. ReadCandles disposes the stream through
        /// its reader.
        /// </summary>
        internal IList<DxFeedCandlePriceLevel> GetCandleHistory(CandleSymbol candleSymbol, DateTime from, DateTime to, CancellationToken token)
        {
            Stream stream = GetHistoryStreamFromCandleData(DxFeedCandledataRecordType.Candle, candleSymbol, from, to, token);
            return ReadCandles(stream, token);
        }

        internal IList<DxFeedTickDataItem> GetTickHistory(CandleSymbol candleSymbol, DateTime from, DateTime to, CancellationToken token)
        {
            using Stream stream = GetHistoryStreamFromCandleData(DxFeedCandledataRecordType.TimeAndSale, candleSymbol, from, to, token);
            return ReadTicks(stream, token);
        }

        /// <summary>
        /// Builds one candle data request and returns the decompressed body. Times are formatted at
        /// one-second resolution with invariant culture, so two instants in the same second give
        /// identical strings and the request is skipped: 10:00:00.100 to 10:00:00.900 returns null.
        /// Null is also returned on cancellation, on a null response, and on any logged exception.
        /// </summary>
        private Stream GetHistoryStreamFromCandleData(DxFeedCandledataRecordType type, CandleSymbol candleSymbol, DateTime from, DateTime to, CancellationToken token)
        {
            string dateTimeFrom = from.ToString("yyyyMMdd-HHmmss-0000", CultureInfo.InvariantCulture);
            string dateTimeTo = to.ToString("yyyyMMdd-HHmmss-0000", CultureInfo.InvariantCulture);

            if (dateTimeFrom.Equals(dateTimeTo))
            {
                return null;
            }

            // Blocks for as long as the limiter configured in the constructor requires.
            // Cancellation can end the wait early, hence the check that follows.
            candledataWaiter.WaitMyTurn(token);
            if (token.IsCancellationRequested)
            {
                return null;
            }

            try
            {
                var devUrl = CandledataDevUrl;
                var prodUrl = CandledataProdUrl;
                // The base URL follows IsDevelopmentConnection; gzip compression is requested here
                // and undone below.
                var url = $"{(IsDevelopmentConnection ? devUrl : prodUrl)}?records={type.GetEnumMember()}&symbols={candleSymbol.HttpEncode()}&start={dateTimeFrom}&stop={dateTimeTo}&compression=gzip&skipServerTimeCheck";
                // The blocking Result runs the request on the caller's thread. A cancelled or
                // failed request surfaces as an exception, which the catch logs and turns into
                // null.
                var response = httpClient.GetAsync(url, token)?.Result;
                if (response == null)
                {
                    return null;
                }
                var gzip = response.Content.ReadAsStreamAsync(token).Result;
                // The decompressed stream is what ReadCandles or ReadTicks consume and dispose.
                return StreamCompression.GZIP.Decompress(gzip);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, connectionName: "dxFeed");
                return null;
            }
        }

        /// <summary>
        /// Parses tab-separated text in which a header row starting with "=Candle" names the
        /// columns, and later rows hold values at the same column indexes. For example, a header of
        /// "=Candle", EventSymbol, Close maps index 1 to EventSymbol and index 2 to Close, so a row
        /// of Candle, X, 12.5 gives Symbol X and Close 12.5. Unnamed or unknown columns are
        /// ignored, and rows whose Close is zero or NaN are dropped.
        /// </summary>
        private static IList<DxFeedCandlePriceLevel> ReadCandles(Stream stream, CancellationToken token)
        {
            var priceLevels = new List<DxFeedCandlePriceLevel>();
            if (stream == null || token.IsCancellationRequested)
            {
                return priceLevels;
            }

            using (var reader = new StreamReader(stream))
            {
                var fields = new Dictionary<int, string>();
                while (!reader.EndOfStream)
                {
                    var line = reader.ReadLine();
                    var items = line.Split('\t');
                    // Lines without a tab, including blank lines, carry no fields and are skipped.
                    if (items.Length <= 1)
                    {
                        continue;
                    }
                    // A later header replaces names index by index. Indexes beyond the new
                    // header's length keep their old names.
                    if (items[0] == "=Candle")
                    {
                        for (var i = 1; i < items.Length; i++)
                        {
                            fields[i] = items[i];
                        }
                    }
                    else
                    {
                        var candle = new DxFeedCandlePriceLevel();
                        for (var i = 1; i < items.Length; i++)
                        {
                            var value = items[i];
                            // Values past the last named column have no name and are ignored.
                            if (fields.TryGetValue(i, out var fieldName))
                            {
                                switch (fieldName)
                                {
                                    case "EventSymbol":
                                        candle.Symbol = value;
                                        break;
                                    case "EventTime":
                                        {
                                            // Accepts times such as yyyyMMdd-HHmmss.fff followed
                                            // by a UTC offset and converts them to UTC. A value in
                                            // any other format leaves Time at its default.
                                            if (DateTime.TryParseExact(value, "yyyyMMdd-HHmmss.fffzzzz",
                                                CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var time))
                                            {
                                                candle.Time = time;
                                            }
                                            break;
                                        }
                                    case "Count":
                                        if (long.TryParse(value, out var count))
                                        {
                                            candle.Count = count;
                                        }
                                        break;
                                    case "Open":
                                        candle.Open = value.ToDouble();
                                        break;
                                    case "High":
                                        candle.High = value.ToDouble();
                                        break;
                                    case "Low":
                                        candle.Low = value.ToDouble();
                                        break;
                                    case "Close":
                                        candle.Close = value.ToDouble();
                                        break;
                                    case "VWAP":
                                        if (value.TryParseInvariantDouble(out var vwap))
                                        {
                                            candle.VWAP = vwap;
                                        }
                                        break;
                                    case "Volume":
                                        if (value.TryParseInvariantDouble(out var volume))
                                        {
                                            candle.Volume = volume;
                                        }
                                        break;
                                    case "BidVolume":
                                        if (value.TryParseInvariantDouble(out var bidVolume))
                                        {
                                            candle.BidVolume = bidVolume;
                                        }
                                        break;
                                    case "AskVolume":
                                        if (value.TryParseInvariantDouble(out var askVolume))
                                        {
                                            candle.AskVolume = askVolume;
                                        }
                                        break;
                                    case "ImpVolatility":
                                        if (value.TryParseInvariantDouble(out var impVolatility))
                                        {
                                            candle.ImpVolatility = impVolatility;
                                        }
                                        break;
                                    case "OpenInterest":
                                        if (value.TryParseInvariantDouble(out var openInterest))
                                        {
                                            candle.OpenInterest = openInterest;
                                        }
                                        break;
                                }
                            }
                        }
                        // The NaN test is needed because NaN compared with 0 is unequal, so the
                        // first test alone would keep such rows.
                        if (candle.Close != 0 && !double.IsNaN(candle.Close))
                        {
                            priceLevels.Add(candle);
                        }
                    }


                }
                return priceLevels;
            }
        }

        /// <summary>
        /// Uses the same layout as ReadCandles with "=TimeAndSale" headers. The header test uses
        /// Contains, so a first cell that has extra text around that marker also counts as a
        /// header. Items whose Price is 0 are dropped, which also removes rows with no Price column
        /// or an unparseable price.
        /// </summary>
        private static IList<DxFeedTickDataItem> ReadTicks(Stream stream, CancellationToken token)
        {
            var ticks = new List<DxFeedTickDataItem>();

            if (stream == null || token.IsCancellationRequested)
            {
                return ticks;
            }
            using (var reader = new StreamReader(stream))
            {
                var fields = new Dictionary<int, string>();
                while (!reader.EndOfStream)
                {
                    var line = reader.ReadLine();
                    var items = line.Split('\t');
                    if (items.Length <= 1)
                    {
                        continue;
                    }
                    if (items[0].Contains("=TimeAndSale"))
                    {
                        for (var i = 1; i < items.Length; i++)
                        {
                            fields[i] = items[i];
                        }
                    }
                    else
                    {
                        var item = new DxFeedTickDataItem();
                        for (var i = 1; i < items.Length; i++)
                        {
                            var value = items[i];
                            if (fields.TryGetValue(i, out var fieldName))
                            {
                                switch (fieldName)
                                {
                                    case "EventSymbol":
                                        item.EventSymbol = value;
                                        break;
                                    case "EventTime":
                                        // Uses the same UTC-converting time format as ReadCandles;
                                        // a value that does not match leaves Time at its default.
                                        if (DateTime.TryParseExact(value, "yyyyMMdd-HHmmss.fffzzzz",
                                                CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out var time))
                                        {
                                            item.Time = time;
                                        }
                                        break;
                                    case "ExchangeCode":
                                        item.ExchangeCode = value;
                                        break;
                                    case "Price":
                                        if (value.TryParseInvariantDouble(out var price))
                                        {
                                            item.Price = price;
                                        }
                                        break;
                                    case "Size":
                                        if (value.TryParseInvariantDouble(out var size))
                                        {
                                            item.Size = size;
                                        }
                                        break;
                                    case "BidPrice":
                                        if (value.TryParseInvariantDouble(out var bidPrice))
                                        {
                                            item.BidPrice = bidPrice;
                                        }
                                        break;
                                    case "AskPrice":
                                        if (value.TryParseInvariantDouble(out var askPrice))
                                        {
                                            item.AskPrice = askPrice;
                                        }
                                        break;
                                    case "SaleConditions":
                                        item.SaleConditions = value;
                                        break;
                                    case "Flags":
                                        if (value.TryParseInvariantInt(out var flags))
                                        {
                                            item.Flags = flags;
                                        }
                                        break;
                                    case "Buyer":
                                        // The literal \NULL marks an absent party and leaves Buyer
                                        // unset; the Seller case below does the same.
                                        if (value != "\\NULL")
                                        {
                                            item.Buyer = value;
                                        }
                                        break;
                                    case "Seller":
                                        if (value != "\\NULL")
                                        {
                                            item.Seller = value;
                                        }
                                        break;
                                }
                            }
                        }
                        if (item.Price != 0)
                        {
                            ticks.Add(item);
                        }
                    }
                }
                return ticks;
            }


        }

        /// <summary>
        /// Sends a GET built by CreateDxFeedWebRequest. An empty authInfo falls back to the bearer
        /// access token.
        /// </summary>
        protected DxFeedHttpResponce<T> SendHttpGetRequest<T>(string uri, string authInfo, CancellationToken token)
        {
            return SendHttpRequest<T>(CreateDxFeedWebRequest(uri, HttpMethod.Get, authInfo), token);
        }

        /// <summary>
        /// Sends the request synchronously. A success body is deserialized into Content, and the
        /// body of a WebException is deserialized into Error. Any other exception is logged by
        /// message and leaves both unset.
        /// </summary>
        protected static DxFeedHttpResponce<T> SendHttpRequest<T>(WebRequest request, CancellationToken token)
        {
            var responce = new DxFeedHttpResponce<T>();
            try
            {
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                {
                    var text = ReadResponce(response);
                    responce.Content = JsonConvert.DeserializeObject<T>(text);
                }
            }
            catch (WebException ex)
            {
                var text = ReadResponce(ex.Response);
                responce.Error = JsonConvert.DeserializeObject<DxFeedError>(text);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log("DxFeed: SendHttpRequest. " + ex.Message);
            }
            return responce;
        }

        /// <summary>
        /// A null or empty authInfo selects Bearer with AccessToken. Anything else is sent as Basic
        /// credentials, which the caller must already have base64-encoded, as GetTicksHistoryAsync
        /// does.
        /// </summary>
        protected WebRequest CreateDxFeedWebRequest(string uri, HttpMethod method, string authInfo)
        {
            var request = WebRequest.CreateHttp(uri);
            request.UserAgent = "DxFeedClient";
            request.ContentType = "application/json";
            request.Method = method.ToString();
            if (string.IsNullOrEmpty(authInfo))
            {
                request.Headers.Add("Authorization", "Bearer " + AccessToken);
            }
            else
            {
                request.Headers.Add("Authorization", "Basic " + authInfo);
            }
            return request;
        }

        /// <summary>
        /// Reads the whole body as text and disposes its stream; the WebResponse itself is left to
        /// the caller.
        /// </summary>
        private static string ReadResponce(WebResponse responce)
        {
            using (Stream dataStream = responce.GetResponseStream())
            using (StreamReader reader = new StreamReader(dataStream))
            {
                return reader.ReadToEnd();
            }
        }

        /// <summary>
        /// Adds the base symbol to the shared quote stream only when no subscriber of that base
        /// symbol holds the quote kind yet, so several exchange codes share one stream symbol.
        /// OnQuote then fans events out by exchange code. CreateSubscription runs after the check,
        /// so the check sees the state before this call.
        /// </summary>
        internal void SubscribeQuote(CandleSymbol symbol)
        {
            if (quoteSubscription == null)
            {
                quoteSubscription = connection.CreateSubscription(EventType.Quote, EventSubscriptionFlag.ForceStream, this);
            }
            if (!subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var symbolCache) ||
                !symbolCache.Contains(DxFeedSubscribeType.Quote))
            {
                quoteSubscription.AddSymbol(symbol.BaseSymbol);
            }
            CreateSubscription(symbol, DxFeedSubscribeType.Quote);

        }

        /// <summary>
        /// Records the level 2 kind first, so a subscriber for the exchange code exists. That
        /// subscriber is then attached to the order book subscriber for its base symbol and order
        /// source, which is created with its snapshot and update handlers on first use.
        /// OrderBookSource is stored so OnOrder can filter order events and UnsubscribeOrderBook
        /// can find the source again. If no subscriber is found, nothing more happens.
        /// </summary>
        internal void SubscribeOrderBook(CandleSymbol symbol, OrderSource orderSource)
        {
            CreateSubscription(symbol, DxFeedSubscribeType.Level2);
            if (subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var symbolCache) &&
                symbolCache.TryGetSubscriber(symbol.ExchangeCode, out var subscriber))
            {
                if (!subscribersByOrderSource.TryGetValue(symbol.BaseSymbol, out var byOrderSource))
                {
                    subscribersByOrderSource[symbol.BaseSymbol] = byOrderSource = new Dictionary<string, OrderbookSubscriber>();
                }
                if (!byOrderSource.TryGetValue(orderSource, out var orderBookSubscription))
                {
                    byOrderSource[orderSource] = orderBookSubscription = new OrderbookSubscriber
                        (handler => connection.CreateIncOrderSnapshotSubscription(handler), symbol.BaseSymbol, orderSource);
                    orderBookSubscription.newOrderSnapshotArrived += OrderBookReconstructor_OnShanpshot;
                    orderBookSubscription.newOrderIncreamentalArrived += OrderBookReconstructor_OnUpdate;
                }
                orderBookSubscription.Subscribe(subscriber);
                subscriber.OrderBookSource = orderSource;
            }
        }

        /// <summary>
        /// Mirrors SubscribeQuote for the shared time-and-sale stream: the base symbol is added
        /// once, and per-exchange routing happens in OnTimeAndSale.
        /// </summary>
        internal void SubscribeTrade(CandleSymbol symbol)
        {
            if (tradeSubscription == null)
            {
                tradeSubscription = connection.CreateSubscription(EventType.TimeAndSale, EventSubscriptionFlag.ForceStream, this);
            }
            if (!subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var symbolCache) ||
                !symbolCache.Contains(DxFeedSubscribeType.Trade))
            {
                tradeSubscription.AddSymbol(symbol.BaseSymbol);
            }
            CreateSubscription(symbol, DxFeedSubscribeType.Trade);
        }

        /// <summary>
        /// Makes sure both ticker subscriptions exist, then re-adds the base symbol to them. The
        /// symbol is removed, the Daybar kind is recorded in the cache, and only then is the symbol
        /// added back, so events delivered after the add find the subscriber registered. Without a
        /// cache entry for the base symbol it returns before touching either stream's symbols.
        /// </summary>
        private void SubscribeDayBar(CandleSymbol symbol)
        {

            if (dayBarCommonSubscription == null)
            {
                dayBarCommonSubscription = connection.CreateSubscription(
                    EventType.Trade | EventType.Summary | EventType.Profile | EventType.TradeETH,
                    EventSubscriptionFlag.ForceTicker,
                    dayBarListener);
            }

            if (dayBarQuoteSubscription == null)
            {
                dayBarQuoteSubscription = connection.CreateSubscription(EventType.Quote, EventSubscriptionFlag.ForceTicker,
                    dayBarListener);
            }

            if (!subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var cache))
            {
                return;
            }

            dayBarCommonSubscription.RemoveSymbols(symbol.BaseSymbol);
            dayBarQuoteSubscription.RemoveSymbols(symbol.BaseSymbol);

            cache.AddSubscription(symbol, DxFeedSubscribeType.Daybar);

            dayBarCommonSubscription.AddSymbol(symbol.BaseSymbol);
            dayBarQuoteSubscription.AddSymbol(symbol.BaseSymbol);
        }

        /// <summary>
        /// The stream symbol is dropped only when RemoveSubscription removed the whole cache entry.
        /// While other kinds or exchange codes remain, the symbol stays on the quote stream.
        /// </summary>
        internal void UnsubscribeQuote(CandleSymbol symbol)
        {
            RemoveSubscription(symbol, DxFeedSubscribeType.Quote);
            if (quoteSubscription != null && !subscribersByExchangeCode.ContainsKey(symbol.BaseSymbol))
            {
                quoteSubscription.RemoveSymbols(symbol.BaseSymbol);
            }
        }

        /// <summary>
        /// Detaches the exchange-code subscriber from the order book subscriber for the source
        /// recorded at subscribe time. That order book subscriber is unhooked and disposed once it
        /// has no subscribers, and the per-symbol dictionary is pruned when it becomes empty. The
        /// level 2 kind is removed from the cache even when these lookups fail.
        /// </summary>
        internal void UnsubscribeOrderBook(CandleSymbol symbol)
        {
            if (subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var symbolCache)
                && symbolCache.TryGetSubscriber(symbol.ExchangeCode, out var subscriber)
                && subscribersByOrderSource.TryGetValue(symbol.BaseSymbol, out var byOrderSource)
                && byOrderSource.TryGetValue(subscriber.OrderBookSource, out var orderBookSubscription))
            {
                orderBookSubscription.Unsubscribe(subscriber);
                if (!orderBookSubscription.HasSubscribers)
                {
                    orderBookSubscription.newOrderSnapshotArrived -= OrderBookReconstructor_OnShanpshot;
                    orderBookSubscription.newOrderIncreamentalArrived -= OrderBookReconstructor_OnUpdate;
                    orderBookSubscription.Dispose();

                    byOrderSource.Remove(subscriber.OrderBookSource);
                }
                if (byOrderSource.Count == 0)
                {
                    subscribersByOrderSource.Remove(symbol.BaseSymbol);
                }
            }
            RemoveSubscription(symbol, DxFeedSubscribeType.Level2);
        }

        /// <summary>
        /// Mirrors UnsubscribeQuote for the shared time-and-sale stream.
        /// </summary>
        internal void UnsubscribeTrade(CandleSymbol symbol)
        {
            RemoveSubscription(symbol, DxFeedSubscribeType.Trade);
            if (tradeSubscription != null && !subscribersByExchangeCode.ContainsKey(symbol.BaseSymbol))
            {
                tradeSubscription.RemoveSymbols(symbol.BaseSymbol);
            }
        }

        /// <summary>
        /// Removes the Daybar kind and drops the symbol from both ticker subscriptions only once
        /// the cache has no subscribers left. The null-conditional calls cover subscriptions that
        /// were never created.
        /// </summary>
        private void UnsubscribeDayBar(CandleSymbol symbol)
        {
            if (!subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var cache))
            {
                return;
            }

            cache.RemoveSubscription(symbol, DxFeedSubscribeType.Daybar);
            if (!cache.HasSubscribers)
            {
                dayBarCommonSubscription?.RemoveSymbols(symbol.BaseSymbol);
                dayBarQuoteSubscription?.RemoveSymbols(symbol.BaseSymbol);
            }
        }

        /// <summary>
        /// Gets or creates the cache for the base symbol and records the kind. When the returned
        /// subscriber lacks the Daybar kind, SubscribeDayBar adds it, so the first kind of each
        /// exchange-code subscriber also starts its daily data. A null subscriber skips that step.
        /// </summary>
        private void CreateSubscription(CandleSymbol symbol, DxFeedSubscribeType type)
        {
            if (!subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var cache))
            {
                subscribersByExchangeCode[symbol.BaseSymbol] = cache = new DxFeedSubscriberCache(symbol);
            }
            var subscriber = cache.AddSubscription(symbol, type);
            if (subscriber != null && !subscriber.ContainsSubscription(DxFeedSubscribeType.Daybar))
            {
                SubscribeDayBar(symbol);
            }
        }

        private void RemoveSubscription(CandleSymbol symbol, DxFeedSubscribeType type)
        {
            if (subscribersByExchangeCode.TryGetValue(symbol.BaseSymbol, out var cache))
            {
                var removedSubscriber = cache.RemoveSubscription(symbol, type);
                // A subscriber whose Count is 1 and whose remaining entry is Daybar has nothing
                // else requested, so its daily data is unsubscribed too.
                if (removedSubscriber != null && removedSubscriber.Count == 1
                    && removedSubscriber.ContainsSubscription(DxFeedSubscribeType.Daybar))
                {
                    UnsubscribeDayBar(symbol);
                }

                // Once nothing is left for the base symbol, its cache entry is removed, which also
                // signals the Unsubscribe methods to drop the stream symbol; the quote and trade streams
                // let it go here too, as a kind unsubscribed earlier left it on its stream.
                if (!cache.HasSubscribers)
                {
                    subscribersByExchangeCode.Remove(symbol.BaseSymbol);
                    quoteSubscription?.RemoveSymbols(symbol.BaseSymbol);
                    tradeSubscription?.RemoveSymbols(symbol.BaseSymbol);
                }
            }
        }

        /// <summary>
        /// Handles quote buffers from the shared stream. Composite quotes go to the subscriber
        /// registered under the default exchange code. Regional quotes go to the subscriber for the
        /// ask exchange code, or failing that the bid exchange code. Buffers for base symbols no
        /// longer in the cache are ignored, which covers events arriving after an unsubscribe.
        /// </summary>
        public void OnQuote<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxQuote
        {
            if (!subscribersByExchangeCode.TryGetValue(buf.Symbol, out var symbolCache))
            {
                return;
            }

            foreach (var quote in buf)
            {
                // Combined quote
                if (quote.Scope == Scope.Composite)
                {
                    if (symbolCache.TryGetSubscriber(default, out var subscriber))
                    {
                        OnNewQuote?.Invoke(subscriber.SymbolId, quote);
                    }
                }
                // Regional quote
                else if (quote.Scope == Scope.Regional)
                {
                    if (symbolCache.TryGetSubscriber(quote.AskExchangeCode, out var subscriber)
                        || symbolCache.TryGetSubscriber(quote.BidExchangeCode, out subscriber))
                    {
                        OnNewQuote?.Invoke(subscriber.SymbolId, quote);
                    }
                }
            }
        }

        /// <summary>
        /// Routes trades the same way, using the trade's own exchange code for regional events.
        /// Setting IsRealTimeReceived here is what makes ProcessOnDayBarTrade report that
        /// subscriber's later day-bar trades as non-history.
        /// </summary>
        public void OnTimeAndSale<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxTimeAndSale
        {
            if (!subscribersByExchangeCode.TryGetValue(buf.Symbol, out var symbolCache))
            {
                return;
            }

            foreach (var trade in buf)
            {
                // Combined trade
                if (trade.Scope == Scope.Composite && symbolCache.TryGetSubscriber(default, out var subscriber)
                    // Regional trade
                    || trade.Scope == Scope.Regional && symbolCache.TryGetSubscriber(trade.ExchangeCode, out subscriber))
                {
                    subscriber.IsRealTimeReceived = true;
                    OnTimeSale?.Invoke(subscriber.SymbolId, trade);
                }
            }
        }

        /// <summary>
        /// Routes order events by exchange code. Composite orders are forwarded directly as updates
        /// with all removal flags false, but only until the subscriber sees an aggregate or
        /// order-scope event. From then on UseOrderBookReconstructor is set, nothing here clears
        /// it, and composite events are dropped. Aggregate events and matching order-scope events
        /// are pushed into the subscriber's reconstructor.
        /// </summary>
        public void OnOrder<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxOrder
        {
            if (!subscribersByExchangeCode.TryGetValue(buf.Symbol, out var symbolCache))
            {
                return;
            }

            foreach (var order in buf)
            {
                if (symbolCache.TryGetSubscriber(order.ExchangeCode, out var subscriber))
                {
                    switch (order.Scope)
                    {
                        case Scope.Composite:
                            if (subscriber.UseOrderBookReconstructor)
                            {
                                break;
                            }
                            OnOrderbookUpdate?.Invoke(subscriber.Symbol.ToString(), order, false, false, false);
                            break;
                        case Scope.Aggregate:
                        case Scope.Order:
                            // Order-scope events count only when their source is the very instance
                            // stored as OrderBookSource, because ReferenceEquals compares
                            // identity, not value. Aggregate events skip this check.
                            if (order.Scope == Scope.Order && !ReferenceEquals(subscriber.OrderBookSource, order.Source))
                            {
                                break;
                            }
                            subscriber.UseOrderBookReconstructor = true;
                            subscriber.OrderBookReconstructor.Push(order);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Relays incremental order book output from the order book subscribers to this client's
        /// public update event.
        /// </summary>
        private void OrderBookReconstructor_OnUpdate(string symbol, IDxOrder order, bool needRemoveFromAsks,
            bool needRemoveFromBids, bool hasRemoveEvent)
        {
            OnOrderbookUpdate?.Invoke(symbol, order, needRemoveFromAsks, needRemoveFromBids, hasRemoveEvent);
        }

        /// <summary>
        /// Relays order book snapshots from the order book subscribers to this client's public
        /// snapshot event.
        /// </summary>
        private void OrderBookReconstructor_OnShanpshot(string symbol, IEnumerable<IDxOrder> asks, IEnumerable<IDxOrder> bids)
        {
            OnOrderbookSnapshot?.Invoke(symbol, asks, bids);
        }

        private void OnDayBarTradeHandler(IDxTradeBase trade)
        {
            ProcessOnDayBarTrade(trade);
        }

        private void OnDayBarTradeETHHandler(IDxTradeBase trade)
        {
            ProcessOnDayBarTrade(trade, true);
        }

        /// <summary>
        /// Shared path for regular and extended-hours trades. Under tradeEventKeyObject, an
        /// extended-hours callback first stores whether its trade is in extended hours. A trade is
        /// then used only when its handler matches that state. Example: an extended-hours event
        /// with IsExtendedTradingHours true sets the flag and passes, and a regular trade arriving
        /// next is skipped; an extended-hours event with the value false clears the flag and is
        /// itself skipped. OnDayBar fires only when Add accepts the trade.
        /// </summary>
        private void ProcessOnDayBarTrade(IDxTradeBase t, bool isEthHandler = false)
        {
            if (subscribersByExchangeCode.TryGetValue(t.EventSymbol, out var cache))
            {
                if (t.Scope == Scope.Composite && cache.TryGetSubscriber(default, out var subscriber)
                    || t.Scope == Scope.Regional && cache.TryGetSubscriber(t.ExchangeCode, out subscriber))
                {
                    lock (tradeEventKeyObject)
                    {
                        if (isEthHandler)
                        {
                            subscriber.IsExternalTradingHours = t.IsExtendedTradingHours;
                        }
                        if (isEthHandler && subscriber.IsExternalTradingHours || !isEthHandler && !subscriber.IsExternalTradingHours)
                        {
                            // Read before Add. Until OnTimeAndSale has delivered a real-time trade
                            // for this subscriber, day-bar trades are reported as history ticks.
                            var isHistoryTick = !subscriber.IsRealTimeReceived;
                            if (subscriber.Add(t))
                            {
                                OnDayBar?.Invoke(subscriber.SymbolId, t, null, null, null, isHistoryTick);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Picks the subscriber by scope as OnQuote does and forwards the quote with no trade,
        /// summary or profile and isHistoryTick false. After the removal below, later quotes for
        /// the symbol reach this handler again only once SubscribeDayBar re-adds it.
        /// </summary>
        private void OnDayBarQuoteHandler(IDxQuote q)
        {
            if (subscribersByExchangeCode.TryGetValue(q.EventSymbol, out var cache))
            {
                if (q.Scope == Scope.Composite && cache.TryGetSubscriber(default, out var subscriber) ||
                q.Scope == Scope.Regional && (
                    cache.TryGetSubscriber(q.AskExchangeCode, out subscriber) ||
                    cache.TryGetSubscriber(q.BidExchangeCode, out subscriber)
                ))
                {
                    OnDayBar?.Invoke(subscriber.SymbolId, trade: null, q, null, null, false);

                    // We must release subscription by dxFeed docs
                    Task.Factory.StartNew(() => { dayBarQuoteSubscription.RemoveSymbols(q.EventSymbol); });
                }
            }
        }

        /// <summary>
        /// Summaries go to the subscriber picked by scope as trades do, and OnDayBar fires only
        /// when Add accepts the summary.
        /// </summary>
        private void OnDayBarSummaryHandler(IDxSummary f)
        {
            if (subscribersByExchangeCode.TryGetValue(f.EventSymbol, out var cache))
            {
                if (f.Scope == Scope.Composite && cache.TryGetSubscriber(default, out var subscriber) ||
                    f.Scope == Scope.Regional && cache.TryGetSubscriber(f.ExchangeCode, out subscriber))
                {
                    if (subscriber.Add(f))
                    {
                        OnDayBar?.Invoke(subscriber.SymbolId, null, null, f, null, false);
                    }
                }
            }
        }

        /// <summary>
        /// Profiles are not routed by scope or exchange: every subscriber of the base symbol
        /// receives the profile, and OnDayBar fires for each one whose Add accepts it.
        /// </summary>
        private void OnDayBarProfileHandler(IDxProfile p)
        {
            if (subscribersByExchangeCode.TryGetValue(p.EventSymbol, out var cache))
            {
                foreach (var subscriber in cache.Subscribers.Values)
                {
                    if (subscriber.Add(p))
                    {
                        OnDayBar?.Invoke(subscriber.SymbolId, null, null, null, p, false);
                    }
                }
            }
        }

        private void ConnectionStateHandler(IDxConnection connection)
        {
            switch (connection.Status)
            {
                case ConnectionStatus.NotConnected:
                    break;
                case ConnectionStatus.Connected:
                    break;
                case ConnectionStatus.LoginRequired:
                    break;
                case ConnectionStatus.Authorized:
                    break;
            }
        }

        private void ConnectionStatusChangedHandler(IDxConnection arg1, ConnectionStatus arg2, ConnectionStatus arg3)
        { }

        private void Connection_OnCreation(object sender, EventArgs e)
        { }

        /// <summary>
        /// The heartbeat value is divided by 1000 before being read as milliseconds, so 25000
        /// becomes 25 ms.
        /// </summary>
        private void OnServerHeartbeat(IDxConnection connection, DateTime serverDateTime, int serverLagMark, int connectionRtt)
        {
            RoundtripTime = TimeSpan.FromMilliseconds(connectionRtt / 1000.0);
        }

        /// <summary>
        /// Chooses the bearer token for the auth and account-lookup requests by exact endpoint
        /// string. Any other string, including one that differs only by a trailing slash, gets the
        /// default token.
        /// </summary>
        private static string GetBearerToken(string authEndpoint) => authEndpoint switch
        {
            "https://services.get.dxfeed.com/api/v1/token" => "<services-bearer-token>",
            "https://devzone.get.dxfeed.com/api/v1/token" => "<devzone-bearer-token>",
            _ => "<default-bearer-token>"
        };

        /// <summary>
        /// Blocks, polling every 300 ms, while a listener for the base symbol is registered and not
        /// yet disposed. It returns at once when none is registered or when the token is cancelled.
        /// It runs inside GetHistory's lock, so the next listener is registered right after it
        /// returns.
        /// </summary>
        private void WaitMyTurn(CandleSymbol candleSymbol, CancellationToken token)
        {
            if (!candleListenersCache.TryGetValue(candleSymbol.BaseSymbol, out var listener))
            {
                return;
            }

            while (!token.IsCancellationRequested && !listener.IsDisposed)
            {
                Thread.Sleep(300);
            }
        }
    }
}
