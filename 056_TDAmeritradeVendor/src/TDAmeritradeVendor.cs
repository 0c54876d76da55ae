/*
 * Connects to the streaming service and serves session schedules and symbol search to the
 * platform. Connect turns the OAuth access token into a user principal over REST, opens a
 * WebSocket to that principal's streamer host, sends a login request, and waits up to 30 seconds
 * for _loginResponse to be assigned outside Connect before subscribing with the first streamer
 * key. OnConnected then starts three background loops sharing one cancellation token, which
 * Disconnect cancels before tearing the socket down. GetSessions merges seven days of market hours
 * by container Id, and SearchSymbols runs parallel searches into one list, removes duplicates by
 * cusip, filters by exchange and type, and caches each result in _symbolInfoProvider.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Authentication;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using TDAmeritradeVendor;
using TDAmeritradeVendor.RestApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using WebSocket4Net;
using TDAmeritradeVendor.Properties;
namespace TDAmeritradeVendor
{
    public sealed partial class TDAmeritradeVendor : Vendor
    {
        private const string VendorName = "TDAmeritrade";
        private const string SettingsAuth = "SETTINGS_AUTH";
        private const string SearchFuturesKey = "SearchFutures";
        private const string DefaultCurrency = "USD";
        private const string InitialBalancesGroup = "#40.Initial balances";
        private const string CurrentBalancesGroup = "#50.Current balances";
        private const string ProjectedBalancesGroup = "#60.Projected balances";
        private const string FundamentalDataGroup = "#40.Fundamental Data";
        /// <summary>
        /// Only changed through Interlocked.Increment, so every request sent gets a distinct id,
        /// starting at 1.
        /// </summary>
        private int _requestId;
        private string _accessToken;
        private WebSocket _webSocket;
        private TimeSpan _pingTime;
        private ResponceContent _loginResponse;
        private UserPrincipal _userPrincipal;
        private CancellationTokenSource _cancellationTokenSource;
        private bool _isDelayed;
        /// <summary>
        /// Empty when the instance is built; the constructor creates them all.
        /// </summary>
        private readonly ConcurrentDictionary<string, HashSet<string>> _exchangeSymbols;
        private readonly ConcurrentDictionary<string, Quote> _symbolProvider;
        private readonly ConcurrentDictionary<string, AmeritradeInstrument> _symbolInfoProvider;
        /// <summary>
        /// Fixed list of accepted exchange names, used by GetExchanges and as the filter that
        /// decides which search results are kept or reported as unknown.
        /// </summary>
        private readonly string[] _exchangeName;
        private readonly HashSet<string> _futureNames;
        /// <summary>
        /// Collects every session container Id built by GetSessions; as a set it ignores repeats
        /// across days.
        /// </summary>
        private readonly HashSet<string> _futureSessions;
        private readonly ConcurrentDictionary<string, double> _rowCounter;
        private readonly ConcurrentDictionary<long, ResponseWaiter<List<IHistoryItem>>> _respWaiters;
        private bool _connectionLost;

    /// <summary>
    /// Vendor meta info
    /// </summary>
    /// <returns></returns>
        public new static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData();
        }

    /// <summary>
    /// Static ctor
    /// </summary>
        static TDAmeritradeVendor()
        {
        }

    /// <inheritdoc />
    /// <summary>
    /// Default ctor
    /// </summary>
        public TDAmeritradeVendor()
        {
            _exchangeSymbols = new ();
            _symbolProvider = new ();
            _symbolInfoProvider = new ();
            _futureSessions = new ();
            _rowCounter = new ();
            _respWaiters = new ();
            _futureNames = new ();
            _exchangeName = new[] { Resources.BELO, Resources.BOX, Resources.BTRD, Resources.BXOF, Resources.BXPH, Resources.BXTN, Resources.CBOE, Resources.CBTR, Resources.CFXS, Resources.CHDV, Resources.CMES, Resources.DERY, Resources.DYMN, Resources.EOFF, Resources.FPSX, Resources.GNME, Resources.HEGX, Resources.HLE, Resources.NQI, Resources.SEAN, Resources.SAXO, Resources.NYSL };
        }

    /// <summary>
    /// Try connect to server
    /// </summary>
    /// <param name="connectRequestParameters"></param>
    /// <returns></returns>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Only an OAuthResult value sets _accessToken; if the setting is missing or of another
            // type, the field keeps whatever it held before the check below.
            var accessTokenSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(SettingsAuth, Resources.ACCESSTOKEN);
            if (accessTokenSetting?.Value is OAuthResult token) _accessToken = token.AccessToken;
            if (string.IsNullOrEmpty(_accessToken)) return ConnectionResult.CreateFail(Resources.CHECKED8, null);
            connectRequestParameters.ConnectingProgress.Report(loc._(Resources.DUPLICATIT, null, Resources.LOCGROUP));
            // Every later step reads accounts[0], so the first account in the principal is the one
            // that logs in and subscribes.
            _userPrincipal = AmeritradeRestClient.GetUserPrincipal(_accessToken, connectRequestParameters.CancellationToken);
            connectRequestParameters.ConnectingProgress.Report(loc._(Resources.BEGINCONNE, null, Resources.LOCGROUP));

            var isDelayedSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(SettingsAuth, Resources.ISDELAYED);
            // The unboxing cast throws if the setting's value is not a bool.
            if (isDelayedSetting != null) _isDelayed = (bool)isDelayedSetting.Value;
            var uriBuilder = new UriBuilder
            {
                Scheme = Resources.WSS,
                Host = _userPrincipal.streamerInfo.streamerSocketUrl,
                Path = Resources.WSS_astTDAalgoTD_ameritrad,
            };
            _webSocket = new WebSocket(uriBuilder.Uri.ToString(), Resources.E, null, null, Resources.E, Resources.E);
            // Handlers are attached before Open so no message, error or close raised during the
            // handshake is missed.
            _webSocket.MessageReceived += WebSocket4Net_MessageReceived;
            _webSocket.Error += OnError;
            _webSocket.Closed += OnClose;
            _webSocket.Open();
            // The same 30-second limit applies to the socket handshake and to the login reply; the
            // stopwatch is restarted between them.
            var timeoutTimer = TimeSpan.FromSeconds(30);
            var sw = new Stopwatch();
            sw.Start();
            // Polls the socket state until it leaves Connecting, returning early on cancellation
            // or timeout.
            while (_webSocket.State == WebSocketState.Connecting)
            {
                if (connectRequestParameters.CancellationToken.IsCancellationRequested) return ConnectionResult.CreateCancelled(Resources.CHECKED9);
                if (sw.Elapsed > timeoutTimer) return ConnectionResult.CreateFail(Resources.TIMEOUTE, null);
            }

            sw.Stop();
            // Any state other than Open once Connecting ends, such as Closed, is reported with the
            // same failure message.
            if (_webSocket.State != WebSocketState.Open) return ConnectionResult.CreateFail(Resources.USERAUTHEN, null);
            connectRequestParameters.ConnectingProgress.Report(loc._(Resources.LOGIN, null, Resources.LOCGROUP));
            // Each setting becomes one key=value pair of the credential; the timestamp is parsed
            // with the current culture, and a value without an offset is read as local time, so
            // for example a parsed instant of 00:00:01 UTC on 1 January 1970 becomes "1000".
            var paramters = new NameValueCollection
            {
                { Resources.USERID, _userPrincipal.accounts[0].accountId },
                { Resources.TOKEN, _userPrincipal.streamerInfo.token },
                { Resources.COMPANY, _userPrincipal.accounts[0].company },
                { Resources.SEGMENT, _userPrincipal.accounts[0].segment },
                { Resources.CDDOMAINID, _userPrincipal.accounts[0].accountCdDomainId },
                { Resources.USERGROUP, _userPrincipal.streamerInfo.userGroup },
                { Resources.ACCESSLEVEL, _userPrincipal.streamerInfo.accessLevel },
                { Resources.AUTHORIZED, Resources.Y },
                { Resources.TIMESTAMP, new DateTimeOffset(DateTime.Parse(_userPrincipal.streamerInfo.tokenTimestamp)).ToUnixTimeMilliseconds().ToString() },
                { Resources.APPID, _userPrincipal.streamerInfo.appId },
                { Resources.ACL, _userPrincipal.streamerInfo.acl }
            };
            // ParseQueryString returns a collection whose ToString yields an encoded
            // key=value&key=value string, which a plain NameValueCollection would not; that string
            // is URL-encoded a second time for the credential field.
            var nvCollection = HttpUtility.ParseQueryString(string.Empty);
            nvCollection.Add(paramters);
            var json = new SocketLoginRequest
            {
                requestid = Interlocked.Increment(ref _requestId),
                account = _userPrincipal.accounts[0].accountId,
                source = _userPrincipal.streamerInfo.appId,
                parameters = new LoginParamters
                {
                    credential = HttpUtility.UrlEncode(nvCollection.ToString()),
                    token = _userPrincipal.streamerInfo.token,
                    version = Resources.TRYSEND_ADMINLOGIN,
                }
            };
            _webSocket.Send(Newtonsoft.Json.JsonConvert.SerializeObject(json));
            sw.Restart();
            // The loop ends only once _loginResponse is assigned outside this method, under the
            // same cancellation and timeout rules.
            while (_loginResponse == null)
            {
                if (connectRequestParameters.CancellationToken.IsCancellationRequested) return ConnectionResult.CreateCancelled(Resources.CHECKED9);
                if (sw.Elapsed > timeoutTimer) return ConnectionResult.CreateFail(Resources.TIMEOUTE, null);
            }

            sw.Stop();
            // A code of 0 is treated as success; otherwise the server's message is used, falling
            // back to a resource text when it is null.
            if (_loginResponse.code != 0) return ConnectionResult.CreateFail(_loginResponse.msg ?? Resources.ERRORINITIA_ERROR, null);
            var symbolSubscriptionString = new SocketSubscribeRequest
            {
                service = Resources.CRCEV_, command = Resources.SUBS, requestid = Interlocked.Increment(ref _requestId), account = _userPrincipal.accounts[0].accountId, source = _userPrincipal.streamerInfo.appId,
                parameters = new SubscribeParamers {keys = _userPrincipal.streamerSubscriptionKeys.keys.First().key, fields = Resources._0_1_2_3_8_10_11}
            };
            _webSocket.Send(Newtonsoft.Json.JsonConvert.SerializeObject(symbolSubscriptionString));
            // Success is returned right after the subscription is sent, without waiting for any
            // reply to it.
            return ConnectionResult.CreateSuccess(Resources.E, null);
        }

    /// <inheritdoc />
    /// <summary>
    /// Called right after vendor connected to server
    /// </summary>
    /// <param name="token"></param>
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);
            // A fresh source per connection; its token is copied into a local so the lambdas keep
            // it even after Disconnect nulls the field.
            _cancellationTokenSource = new CancellationTokenSource();
            var localToken = _cancellationTokenSource.Token;
            // The discards drop the tasks these methods return, so nothing here waits on them; the
            // loops stop only through localToken.
            Task.Factory.StartNew(() => _ = this.ProcessIncomingMessages(localToken), localToken);
            Task.Factory.StartNew(() => _ = this.ProcessSubscriptions(localToken), localToken);
            Task.Factory.StartNew(() => _ = this.MonitorConnection(localToken), localToken);
        }

    /// <summary>
    /// Called before connection terminated
    /// </summary>
        public override void Disconnect()
        {
            if (_cancellationTokenSource != null)
            {
                // Cancel comes before Dispose so the loops see the request; nulling the field
                // makes a second Disconnect skip this block.
                _cancellationTokenSource.Cancel();
                _cancellationTokenSource.Dispose();
                _cancellationTokenSource = null;
            }

            // websocket implements IDispose
            if (_webSocket != null)
            {
                // Handlers are removed before Close, so the close below does not run OnClose.
                _webSocket.MessageReceived -= WebSocket4Net_MessageReceived;
                _webSocket.Error -= OnError;
                _webSocket.Closed -= OnClose;
                _webSocket.Close();
                _webSocket.Dispose();
                _webSocket = null;
            }

            base.Disconnect();
        }

    /// <inherit />
        public override PingResult Ping()
        {
            // Socket state is checked first, then the _connectionLost flag; only when both pass is
            // the stored _pingTime reported.
            if (_webSocket.State != WebSocketState.Open)
                return PingResult.Disconnected();
            if (_connectionLost) return PingResult.Disconnected();
            return new PingResult { State = PingEnum.Connected, PingTime = _pingTime };
        }

    /// <inheritdoc />
    /// <summary>
    ///    Enable or disable setting allowNonFixedList in UI
    /// </summary>
        public override bool AllowNonFixedList => true;

    /// <inheritdoc />
    /// <summary>
    /// Get all exchanges from server for filter at GUI
    /// </summary>
    /// <param name="token"></param>
    /// <returns></returns>
        public override IList<MessageExchange> GetExchanges(CancellationToken token) => _exchangeName.Select(a => new MessageExchange(a)).ToList();

    /// <inheritdoc />
    /// <summary>
    /// Called when platform request symbol sessions
    /// </summary>
    /// <param name="token"></param>
    /// <returns></returns>
        public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
        {
            var result = new List<MessageSessionsContainer>();
            // Seven dates centred on today in UTC: if today is the 10th, the dates run from the
            // 7th to the 13th.
            foreach (var date in Enumerable.Range(0, 7).Select(a => DateTime.UtcNow.Date.AddDays(a - 3)).ToArray())
            {
                if (token.IsCancellationRequested) return result;
                var symbolSchedule = AmeritradeRestClient.GetMarketHours(_accessToken, date, token);
                // A day with no schedule is skipped, and the rest of the week is still fetched.
                if (symbolSchedule == null) continue;
                foreach (var marketHours in symbolSchedule.Values.SelectMany(a => a.Values).ToArray())
                {
                    if (token.IsCancellationRequested) return result;
                    // Entries without session hours or whose date does not match the expected
                    // format are dropped; the weekday comes from the entry's own date, not the
                    // loop date.
                    if (marketHours.sessionHours == null || !DateTime.TryParseExact(marketHours.date, Resources.YYYY_MMDD, CultureInfo.InvariantCulture, DateTimeStyles.None, out var dt)) continue;
                    var sessions = new List<Session>();
                    if (marketHours.sessionHours.preMarket != null)
                        sessions.AddRange(marketHours.sessionHours.preMarket.Select(a => new Session {IsPreMarketSession = true, Start = a.start, End = a.end}));
                    if (marketHours.sessionHours.regularMarket != null)
                        sessions.AddRange(marketHours.sessionHours.regularMarket.Select(a => new Session {Start = a.start, End = a.end}));
                    if (marketHours.sessionHours.postMarket != null)
                        sessions.AddRange(marketHours.sessionHours.postMarket.Select(a => new Session {IsAfterMarketSession = true, Start = a.start, End = a.end}));
                    // The Id joins market type and exchange, then the product only for the one
                    // market type that is matched, else a fixed resource text, so all products of
                    // other market types on an exchange share one Id.
                    var container = new MessageSessionsContainer
                    {
                        Id = $"{marketHours.marketType}{Resources._7__8_8}{marketHours.exchange}{Resources._7__8_8}{(marketHours.marketType == Resources.EVENTMONIT ? marketHours.product : Resources.MKTH)}",
                        SessionsSets = new[] {new SessionsSet {Days = new[] {dt.DayOfWeek}, Sessions = sessions.ToArray()}},
                    };
                    _futureSessions.Add(container.Id);
                    result.Add(container);
                }
            }

            // Returns the empty list as is when no day produced a container.
            if (!result.Any()) return result;
            // Keeps the first container per Id and gathers the session sets of all seven days into
            // it, so every weekday keeps its schedule for that Id.
            return result.GroupBy(a => a.Id).Select(a =>
            {
                var merged = a.First();
                merged.SessionsSets = a.SelectMany(b => b.SessionsSets).ToArray();
                return merged;
            }).ToList();
        }

    /// <inheritdoc />
    /// <summary>
    /// Called when platform need search symbols
    /// </summary>
    /// <param name="requestParameters"></param>
    /// <returns></returns>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var symbols = new List<MessageSymbolInfo>();
            var filterList = new List<string>();
            // Filters containing ':' or already carrying the futures prefix are not searched at
            // all.
            if (requestParameters.FilterName.Contains(':')) return symbols;
            if (requestParameters.FilterName.StartsWith(Resources.SEARCHFOCUS)) return symbols;
            // Futures are only searched this way in delayed mode, and only on the three listed
            // exchanges that the request also asks for.
            if (_isDelayed && requestParameters.SymbolTypes.Contains(SymbolType.Futures))
            {
                var allowedExchanges = new HashSet<string> { Resources.HLE, Resources.NQI, Resources.SEAN }.Intersect(requestParameters.ExchangeIds).ToArray();
                // When the prefixed filter does not parse as a futures symbol, GenerateTicker
                // supplies candidate tickers for each exchange; when it does, one contract string
                // per exchange is built instead.
                if (FuturesSymbolParser.Parse($"{Resources.SEARCHFOCUS}{requestParameters.FilterName}") == null)
                    filterList.AddRange(allowedExchanges.SelectMany(a => GenerateTicker($"{Resources.SEARCHFOCUS}{requestParameters.FilterName}", a)));
                else
                    filterList.AddRange(allowedExchanges.Select(a => a.GetFuturesContract($"{Resources.SEARCHFOCUS}{requestParameters.FilterName}")));
            }

            // Forex needs the SAXO exchange and a '/' past the first character: "EUR/USD" (index
            // 3) is searched, "/ES" (index 0) is not.
            if (requestParameters.SymbolTypes.Contains(SymbolType.Forex) && requestParameters.ExchangeIds.Contains(Resources.SAXO))
            {
                var spolitIndex = requestParameters.FilterName.IndexOf('/');
                if (spolitIndex != -1 && spolitIndex != 0) filterList.Add(requestParameters.FilterName);
            }

            if (requestParameters.SymbolTypes.Contains(SymbolType.Indexes))
            {
                filterList.Add(requestParameters.FilterName);
            }

            var quotes = new List<AmeritradeInstrument>();

            // Each filter gets its own search task, and all of them append their instruments into
            // quotes.
            var tasks = new List<Task>();
            var cts = CancellationToken.None;
            foreach (var fltr in filterList)
            {
                tasks.Add(Task.Factory.StartNew(() => SearchInstruments(requestParameters, fltr, quotes), cts));
            }

            // SearchFutures runs on every request, whatever symbol types were asked for.
            tasks.Add(Task.Factory.StartNew(() => _ = SearchFutures(requestParameters, quotes), cts));
            // Waits on all tasks with no cancellation, so the search returns only after every task
            // has finished.
            Task.WaitAll(tasks.ToArray(), cts);

            // unique only
            quotes = quotes.DistinctBy(a => a.cusip).ToList();
            foreach (var ator in quotes)
            {
                // The exchange is normalised through CorrectExchange before it is looked up;
                // unknown names are registered and their instruments dropped.
                var exchange = ator.exchange.CorrectExchange();
                if (!_exchangeName.Contains(exchange))
                {
                    RegisterUnknownExchange(exchange);
                    continue;
                }

                if (!requestParameters.ExchangeIds.Contains(exchange)) continue;
                var messageSymbolInfo = new MessageSymbolInfo(ator.symbol);
                FillSymbolInfo(messageSymbolInfo, ator);
                // The symbol type is only known after FillSymbolInfo; matching symbols are
                // returned and cached by Id, so a later search for the same Id replaces the cached
                // instrument.
                if (requestParameters.SymbolTypes.Contains(messageSymbolInfo.SymbolType))
                {
                    symbols.Add(messageSymbolInfo);
                    _symbolInfoProvider[messageSymbolInfo.Id] = ator;
                }
            }

            return symbols;
        }
    }
}
