/*
 * Wraps a market data service in a blocking client. Connect authenticates over HTTP, keeps the
 * returned session id and webmaster id, then opens a streaming connection and waits until it
 * leaves its connecting states. Each data method builds a GET request carrying those stored ids,
 * parses the JSON reply with shared serializer settings and blocks until the result is ready.
 * Stream messages come in through handlers wired in the constructor, are wrapped in model classes
 * and raised again through the NewMessage event. The data calls send the ids that Connect stores,
 * so before it succeeds they go out without them.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using FluentWeb;
using FluentWeb.Extensions;
using Newtonsoft.Json;
using SelmeRen.API.Extensions;
using SelmeRen.API.Models;
using SelmeRen.API.Models.Authentication;
using SelmeRen.API.Models.History;
using SelmeRen.API.Models.Lookup;
using SelmeRen.API.Models.MarketData;
using SelmeRen.Streamer.Client;
using SelmeRen.Streamer.Message.Control;
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API
{
    public class SelmeRenClient
    {
        private const string SERVICE_URI = "app.selmeren.com";
        public const string BASE_URI = "https://" + SERVICE_URI;

        /// <summary>The service address the client talks to (REST and stream); BASE_URI unless set (e.g. a local replacement server).</summary>
        public static string BaseUri { get; set; } = BASE_URI;

        private const String BEARER_TOKEN = "<BEARER_TOKEN>";


        private StreamWriter streamWriter;
        /// <summary>
        /// ping and lastPingChecking form the cache behind RoundTripTime; lastPingChecking starts
        /// at DateTime.MinValue, so the first read always sends a request.
        /// </summary>
        private TimeSpan ping;
        private DateTime lastPingChecking;
        private readonly MarketdataStream stream;
        /// <summary>
        /// Each Connect creates a new event before it opens the stream, and OnStreamStateChange or
        /// Disconnect signals it to release the waiting Connect; it stays null until the first
        /// Connect gets a session id.
        /// </summary>
        private ManualResetEventSlim connectEvent;
        private readonly HttpClient httpClient;
        /// <summary>
        /// wmid and sid are set by a successful Connect and are sent as webmasterId and sid on the
        /// data requests; they stay null until then.
        /// </summary>
        private string wmid;
        private string sid;

        /// <summary>
        /// Static map from exchange code to display name, shared by every instance. It is exposed
        /// as a mutable IDictionary, so a change made by one caller is seen by all, and lookups use
        /// the default case-sensitive string comparison.
        /// </summary>
        public static IDictionary<string, string> Exchanges { get; } = new Dictionary<string, string>
        {
            ["DJI"] = "Dow Jones Indexes",
            ["DJUS"] = "Dow Jones US Symbols",
            ["DJWIL"] = "Dow Jones Wilshire Symbols",
            ["DJX"] = "Dow Jones International Symbols",
            ["DJEOD"] = "Dow Jones Summary Only Symbols",
            ["DJHF"] = "Dow Jones Hedge Funds",
            ["MDX"] = "CBOE Global Indexes",
            ["RUS"] = "Russell Tick Indices",
            ["BATS"] = "Bats BZX Listed Securities",
            ["BZX"] = "Bats (BZX Market)",
            ["EDGX"] = "Bats (EDGX Market)",
            ["IEXG"] = "IEX Trading",
            ["MSI"] = "Morningstar Open Indexes",
            ["MEMX"] = "Members Exchange",
            ["NDD"] = "Nasdaq Alternative Display Facility",
            ["NSC"] = " Nasdaq Capital Market",
            ["NSD"] = "Nasdaq Global Market",
            ["NGS"] = "Nasdaq Global Select Market",
            ["GIDS"] = "Nasdaq GIDS Indices",
            ["NMF"] = "Nasdaq Mutual Funds",
            ["OBB"] = "Nasdaq OTC Bulletin Board (OTCBB)",
            ["OTCQB"] = "Nasdaq OTCQB US  Registered",
            ["OTCQX"] = "Nasdaq Pink Quote OTCQX",
            ["OTO"] = "Nasdaq OTC Markets (Pink Sheets)",
            ["GREY"] = "Nasdaq OTC Grey Market",
            ["CVEM"] = "Nasdaq OTC Caveat  Emptor Market",
            ["NYGIF"] = "NYSE Global Index Feed (GIF) Exchange",
            ["AMX"] = "SIAC NYSE American Equities Exchange",
            ["NYE"] = "SIAC New York Stock Equities Exchange",
            ["ARCA"] = "SIAC New York Arca Equities Exchange",
            ["OPRAC"] = "OPRA Composite",
            ["BOX"] = "BOX Options Exchange",
            ["CBO"] = "CBOE Options Exchange",
            ["AOE"] = "NYSE American Options Exchange",
            ["IOE"] = "Nasdaq ISE Options Exchange",
            ["GMNI"] = "Nasdaq GEMX Options Exchange",
            ["MCRY"] = "Nasdaq MRX Options Exchange",
            ["PHO"] = "Nasdaq PHLX Options Exchange",
            ["MIO"] = "Miami International Securities Exchange",
            ["MPO"] = "MIAX PEARL Options Exchange",
            ["EMLD"] = "MIAX EMERALD Options Exchange",
            ["NSO"] = "Nasdaq Options Market",
            ["BXO"] = "Nasdaq BX Options Exchange",
            ["NYO"] = "NYSE Arca Options",
            ["C2O"] = "CBOE C2 Options Exchange",
            ["BTO"] = "CBOE BZX Options Exchange",
            ["EGO"] = "CBOE EDGX Options",
            ["CBT"] = "Chicago Board of Trade",
            ["CME"] = "Chicago Mercantile Exchange",
            ["CMEG"] = "Chicago Mercantile Exchange Globex",
            ["CMESP"] = "CME S&P Cash Indices (Fee-Exempt)",
            ["SPIB"] = "CME S&P Base Indices  (S&P 500/100 only)",
            ["SPIC"] = "CME S&P Complete Indices (Complete)",
            ["CMX"] = "Commodity Exchange (COMEX)",
            ["FCMX"] = " Commodity Exchange - Open Outcry (COMEX)",
            ["NBT"] = "New York Board of Trade",
            ["NMX"] = "New York Mercantile Exchange (NYMEX)",
            ["FNMX"] = "New York Mercantile Exchange - Open Outcry (NYMEX)",
            ["PHL"] = "NASDAQ OMX Futures",
            ["TSX"] = "Toronto Stock Exchange (TSX)", 
            ["CDX"] = "Canadian Venture Exchange",
            ["MOE"] = "Montreal Options Exchange",
            ["TSXC"] = "TSX Canadian Consolidated Quotes (CCQ)",
            ["TSXVC"] = "TSXV Canadian Consolidated Quotes (CCQ)",
            ["ALPHA"] = "Alpha Exchange",
            ["CNQ"] = "Canadian Securities Exchange (CNSX)",
            ["PURE"] = "Canadian Securities Exchange (PURE)",
            ["CHIX"] = "Nasdaq CXC (Chi-X) ATS",
            ["CX2"] = "Nasdaq CX2 ATS",
            ["CXD"] = "Nasdaq CXD",
            ["CXB"] = "Nasdaq Basic Canada",
            ["OMEGA"] = "Omega ATS",
            ["LYNX"] = "Lynx ATS",
            ["TCM"] = "TriAct MatchNow",
            ["LQN"] = "Liquidnet Canada",
            ["ICX"] = "Instinet Canada",
            ["AQN"] = "NEO ATS (NEO-N) (TSX/TSXV Listings)",
            ["AQL"] = "NEO Exchange (NEO-L) (TSX/TSXV Listings)",
            ["AQNL"] = "NEO ATS (NEO-N) (NEO Exchange Listings)",
            ["AQLL"] = "NEO Exchange (NEO-L) (NEO Exchange Listings)",
            ["CMF"] = "Canadian Mutual Funds/Money Market",
            ["LSE"] = "London Stock Exchange",
            ["LSEI"] = "London Stock Exchange  International",
            ["LSEN"] = "FTSE Indexes",
            ["LSENA"] = "FTSE Indexes North  America",
            ["LIBOR"] = "Libor Rates",
            ["RATE"] = "Bank Rates",
            ["FRXL"] = "Foreign Currency Exchange Rates (FOREX)",
            ["ZBNNC"] = "Cryptocurrencies",
            ["SPMTL"] = "Spot Market Metals",
            ["AR"] = "Merval, Argentina",
            ["AS"] = "Amsterdam, Netherlands",
            ["AT"] = "Athens, Greece",
            ["AU"] = "Sydney, Australia",
            ["MA"] = "Madrid, Spain",
            ["BE"] = "Berlin, Germany",
            ["BR"] = "Brussels, Belgium",
            ["BV"] = "Bovespa, Brazil",
            ["CL"] = "Santiago, Chile",
            ["CO"] = "Copenhagen, Denmark",
            ["DB"] = "Xetra, Deutsche Boerse",
            ["DBIDX"] = "Deutsche Borse Indexes",
            ["DU"] = "Dusseldorf, Germany",
            ["EUIDX"] = "European Indexes",
            ["FF"] = "Frankfurt, Germany",
            ["HA"] = "Hanover, Germany NW",
            ["HI"] = "Helsinki, Finland",
            ["HK"] = "Hong Kong",
            ["HM"] = "Hamburg, Germany",
            ["IE"] = "Irish Stock Exchange",
            ["LS"] = "Lisbon, Portugal",
            ["MB"] = "Mumbai, India",
            ["MU"] = "Munich, Germany",
            ["MX"] = "Mexico",
            ["MI"] = "Milan, Italy",
            ["NKK"] = "Nikkei, Japan",
            ["PA"] = "Paris, France",
            ["SH"] = "Shanghai, China",
            ["SI"] = "Singapore",
            ["SM"] = "SIX Swiss Exchange",
            ["ST"] = "Stockholm, Sweden",
            ["SG"] = "Stuttgart, Germany",
            ["SZ"] = "Shenzhen, China",
            ["TG"] = "Tradegate, Germany",
            ["CMIUS"] = "U.S. MJIC Marijuana Index",
            ["CMICA"] = "Canadian MJIC Marijuana Index",
            ["CCCCI"] = "Canadian Cannabis Composite Index",
            ["CNCVC"] = "Canadian Cannabis Stock Index",
            ["CNCVU"] = "US Cannabis Stock Index",
            ["CUINN"] = "Uranium Investing News Index",
            ["CMLCC"] = "Midas Letter Canadian Cannabis Composite Index"
        };

        /// <summary>
        /// True only when the stream exists and reports CONNECTED; the property pattern also gives
        /// false for a null stream.
        /// </summary>
        public bool Connected => this.stream is { State: STATE.CONNECTED };

        /// <summary>
        /// Times a blocking GET to /quote/version and caches the result for one minute. A read 30
        /// seconds after the last check returns the stored value; a read 61 seconds after sends a
        /// new request. A failed request stores TimeSpan.Zero, and because the finally block
        /// updates the check time, that zero is also kept for a minute. The getter blocks the
        /// calling thread for the whole request, up to the HttpClient timeout.
        /// </summary>
        public TimeSpan RoundTripTime
        {
            get
            {
                if (DateTime.UtcNow - this.lastPingChecking < TimeSpan.FromMinutes(1))
                {
                    return this.ping;
                }

                try
                {
                    var sw = Stopwatch.StartNew();
                    // The response status is not checked, so an error status still counts as a
                    // measured round trip.
                    this.httpClient.GetAsync("/quote/version").GetResultWithoutContextCapturing();
                    sw.Stop();

                    this.ping = sw.Elapsed;
                }
                catch
                {
                    this.ping = default;
                }
                finally
                {
                    this.lastPingChecking = DateTime.UtcNow;
                }

                return this.ping;
            }
        }

        /// <summary>
        /// Raised synchronously from OnStreamMessage for each stream message of a known market data
        /// type, on the thread that runs the stream's message handler.
        /// </summary>
        public event EventHandler<SelmeRenEventArgs> NewMessage;

        /// <summary>
        /// Builds the serializer settings once for all instances: dates are read as UTC and null
        /// members are skipped. Every data method passes these settings; the authentication call in
        /// Connect does not.
        /// </summary>
        static SelmeRenClient()
        {
            JsonSerializerSettings = new JsonSerializerSettings
            {
                DateTimeZoneHandling = DateTimeZoneHandling.Utc,
                NullValueHandling = NullValueHandling.Ignore
            };
        }

        /// <summary>
        /// Creates the stream and attaches all four handlers before Connect can open it. The
        /// HttpClient takes BaseUri as it is at construction, so a later change to BaseUri reaches
        /// only the stream address used by Connect, not this instance's REST calls. The one-hour
        /// timeout limits every blocking request, RoundTripTime included.
        /// </summary>
        public SelmeRenClient()
        {
            this.stream = StreamerAPI.Create(new StreamConfig());
            this.stream.OnMessage += this.OnStreamMessage;
            this.stream.OnError += this.OnStreamError;
            this.stream.OnCtrlMessage += this.OnStreamCtrlMessage;
            this.stream.OnStateChange += this.OnStreamStateChange;

            this.httpClient = new HttpClient
            {
                BaseAddress = new Uri(BaseUri),
                Timeout = TimeSpan.FromHours(1)
            };
        }

        /// <summary>
        /// Returns null once the stream has been opened and has moved past its connecting and login
        /// states; otherwise it returns an error text. A null return does not mean the stream is
        /// connected, because any other final state also releases the wait, so check Connected
        /// afterwards.
        /// </summary>
        public string Connect(SelmeRenCredentials credentials, CancellationToken cancellation)
        {
            LogOutput($"Connect. {credentials}");

            try
            {
                //https://app.selmeren.com/auth/p/authenticate/v0/
                var authResponse = "auth/p/authenticate/v0/"
                    .Post()
                    .WithJsonBody(credentials)
                    .FetchAs<SelmeRenAuthenticateResponse>(this.httpClient, cancellation)
                    .GetResultWithoutContextCapturing();

                // An empty or missing session id counts as failed authentication. The service's
                // message is returned as the error, no stream is opened, and any earlier wmid and
                // sid are left as they were.
                if (String.IsNullOrEmpty(authResponse.Sid))
                {
                    return authResponse.Message;
                }

                // These are stored only after a session id arrives, and every later data request
                // sends them.
                this.wmid = credentials.Wmid;
                this.sid = authResponse.Sid;

                // A new event is created before Open, so a state change raised during Open signals
                // this call's event and not an older one that is already set.
                this.connectEvent = new ManualResetEventSlim();
                this.stream.Open(BaseUri + "/cache/stream/v1", new SelmeRen.Streamer.Client.Auth.EnduserCredentials(
                            credentials.Wmid,
                            credentials.Username,
                            credentials.Password));

                // Blocks, with no timeout, until OnStreamStateChange sees a state other than
                // CONNECTING or LOGIN or Disconnect sets the event. Cancelling throws
                // OperationCanceledException, which the catch below turns into its message.
                this.connectEvent.Wait(cancellation);

                return null;
            }
            catch (Exception e)
            {
                // Uses the inner exception's message when there is one, so a wrapped failure
                // reports its cause; otherwise it uses the exception's own message.
                return e.InnerException?.Message ?? e.Message;
            }
        }

        /// <summary>
        /// Sets the connect event first so that a Connect blocked in Wait returns, then closes and
        /// disposes the stream. The stream is readonly and is created only in the constructor, so
        /// after this the instance has no stream to open again, and reconnecting needs a new
        /// client.
        /// </summary>
        public void Disconnect()
        {
            LogOutput("Disconnect");

            this.connectEvent?.Set();
            this.stream.Close();
            this.stream.Dispose();
            this.streamWriter?.Close();
        }

        /// <summary>
        /// Lists the symbols of one exchange, filtered by instrument type and leading text, and
        /// authenticates with the stored webmaster id and session id.
        /// </summary>
        public SelmeRenResponse<SelmeRenLookupDataResult> GetSymbolList(string exchangeCode, string type, string startsWith,
            CancellationToken cancellation)
        {
            return "data/getSymbolList.json"
                .Get()
                .WithParameter("excode", exchangeCode)
                .WithParameter("instrumentType", type)
                .WithParameter("startsWith", startsWith)
                .WithParameter("webmasterId", this.wmid)
                .WithParameter("sid", this.sid)
                .FetchAs<SelmeRenResponse<SelmeRenLookupDataResult>>(
                    this.httpClient,
                    cancellation,
                    JsonSerializerSettings)
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// Searches by symbol and by name, with up to 1000 results per call. Unlike the other data
        /// calls it authenticates with the fixed bearer token plus the webmaster id and sends no
        /// session id, and it parses a bare JSON array instead of a response envelope.
        /// </summary>
        public SelmeRenSmartLookupItem[] Lookup(string searchCriteria, CancellationToken cancellation)
        {
            return "data/lookup.json"
                .Get()
                .WithHeader("authorization", "Bearer " + BEARER_TOKEN)
                .WithParameter("webmasterId", this.wmid)
                .WithParameter("searchType", "symbol,name")
                .WithParameter("limit", 1000)
                .WithParameter("q", searchCriteria)
                .FetchAs<SelmeRenSmartLookupItem[]>(
                    this.httpClient,
                    cancellation,
                    JsonSerializerSettings)
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// Only the date part of start and end is sent, so a start at 15:30 goes out as that day's
        /// date alone. The DateTime kind is not converted before formatting, and the interval
        /// number is passed through unchanged.
        /// </summary>
        public SelmeRenResponse<SelmeRenIntervalsResult> GetIntervals(string symbol, int interval, DateTime start, DateTime end,
            CancellationToken cancellation)
        {
            return "data/getIntervals.json"
                .Get()
                .WithParameter("webmasterId", this.wmid)
                .WithParameter("sid", this.sid)
                .WithParameter("symbol", symbol)
                .WithParameter("interval", interval)
                .WithParameter("start", $"{start:yyyy-MM-dd}")
                .WithParameter("end", $"{end:yyyy-MM-dd}")
                .FetchAs<SelmeRenResponse<SelmeRenIntervalsResult>>(
                    this.httpClient,
                    cancellation,
                    JsonSerializerSettings)
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// Unlike the interval calls, start and end keep their time of day to the second, for
        /// example 09:30:00 after a T separator, and no offset is added. A UTC DateTime and a local
        /// DateTime with the same clock reading therefore send the same text.
        /// </summary>
        public SelmeRenResponse<SelmeRenTradeResult> GetHistoricalTrades(string symbol, DateTime start, DateTime end, int limit,
            CancellationToken cancellation)
        {
            return "data/getHistoricTradesBySymbol.json"
                .Get()
                .WithParameter("webmasterId", this.wmid)
                .WithParameter("sid", this.sid)
                .WithParameter("symbol", symbol)
                .WithParameter("startDateTime", $"{start:yyyy-MM-ddTHH:mm:ss}")
                .WithParameter("endDateTime", $"{end:yyyy-MM-ddTHH:mm:ss}")
                .WithParameter("limit", limit)
                .FetchAs<SelmeRenResponse<SelmeRenTradeResult>>(
                    this.httpClient,
                    cancellation,
                    JsonSerializerSettings)
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// Same request shape as GetIntervals without the interval parameter, with the same result
        /// type; only dates are sent, without time of day.
        /// </summary>
        public SelmeRenResponse<SelmeRenIntervalsResult> GetFullHistory(string symbol, DateTime start, DateTime end,
            CancellationToken cancellation)
        {
            return "data/getFullHistory.json"
                .Get()
                .WithParameter("webmasterId", this.wmid)
                .WithParameter("sid", this.sid)
                .WithParameter("symbol", symbol)
                .WithParameter("start", $"{start:yyyy-MM-dd}")
                .WithParameter("end", $"{end:yyyy-MM-dd}")
                .FetchAs<SelmeRenResponse<SelmeRenIntervalsResult>>(
                    this.httpClient,
                    cancellation,
                    JsonSerializerSettings)
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// Returns the chain result directly and not inside a response envelope.
        /// </summary>
        public SelmeRenOptionChainResult GetOptionChain(string symbol, CancellationToken cancellation)
        {
            return "data/getOptionChain.json"
                .Get()
                .WithParameter("webmasterId", this.wmid)
                .WithParameter("sid", this.sid)
                .WithParameter("symbol", symbol)
                .FetchAs<SelmeRenOptionChainResult>(
                    this.httpClient,
                    cancellation,
                    JsonSerializerSettings)
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// The single symbol is sent under the plural symbols parameter, and the reply is parsed
        /// into the same type as GetOptionChain.
        /// </summary>
        public SelmeRenOptionChainResult GetOption(string symbol, CancellationToken cancellation)
        {
            return "data/getOptions.json"
                .Get()
                .WithParameter("webmasterId", this.wmid)
                .WithParameter("sid", this.sid)
                .WithParameter("symbols", symbol)
                .FetchAs<SelmeRenOptionChainResult>(
                    this.httpClient,
                    cancellation,
                    JsonSerializerSettings)
                .GetResultWithoutContextCapturing();
        }

        /// <summary>
        /// Subscribes one symbol to one data type through the stream. The stream's response is only
        /// passed to the log helper and is not returned, so the caller gets no result. A type that
        /// Convert does not map subscribes to quotes.
        /// </summary>
        public void Subscribe(string symbol, SelmeRenMarketDataType type)
        {
            LogOutput($"Subscribe {type} for {symbol}...");
            var response = this.stream.Subscribe(new[] { symbol }, new[] { Convert(type) });
            LogInput($"Subscribe {type} for {symbol} result: {response}");
        }

        /// <summary>
        /// Works like Subscribe: an unmapped type unsubscribes quotes, and the response goes only
        /// to the log helper.
        /// </summary>
        public void Unsubscribe(string symbol, SelmeRenMarketDataType type)
        {
            LogOutput($"Unsubscribe {type} for {symbol}...");
            var response = this.stream.Unsubscribe(new[] { symbol }, new[] { Convert(type) });
            LogInput($"Unsubscribe {type} for {symbol} result: {response}");
        }

        /// <summary>
        /// Wraps each message of a known type in its model and raises NewMessage; a message of any
        /// other type is logged and dropped without an event.
        /// </summary>
        private void OnStreamMessage(MarketdataMessage message)
        {
            LogInput($"{message}");

            SelmeRenMarketData marketData = message switch
            {
                Quote quote => new SelmeRenQuote(quote),
                Trade trade => new SelmeRenTrade(trade),
                PriceData priceData => new SelmeRenPriceData(priceData),
                BookOrder bookOrder => new SelmeRenBookOrder(bookOrder),
                BookDelete bookDelete => new SelmeRenBookDelete(bookDelete),
                PurgeBook purgeBook => new SelmeRenPurgeBook(purgeBook),
                IVGreeks greeks => new SelmeRenGreeks(greeks),
                _ => null
            };
            if (marketData != null)
            {
                this.OnNewMessage(new SelmeRenEventArgs(marketData));
            }
        }

        /// <summary>
        /// CONNECTING and LOGIN count as in-between states and leave Connect waiting; any other new
        /// state releases it. Later changes set the event again, which has no effect on a
        /// ManualResetEventSlim that is already set, and the null check covers changes before the
        /// first Connect.
        /// </summary>
        private void OnStreamStateChange(STATE oldValue, STATE newValue)
        {
            LogInput($"State changed {oldValue} -> {newValue}");

            switch (newValue)
            {
                case STATE.CONNECTING:
                case STATE.LOGIN:
                    break;
                default:
                    this.connectEvent?.Set();
                    break;
            }
        }

        /// <summary>
        /// Control messages are only logged and change nothing in the client.
        /// </summary>
        private void OnStreamCtrlMessage(CtrlMessage message)
        {
            LogInput($"{message}");
        }

        /// <summary>
        /// Stream errors are only logged: they do not release a waiting Connect or reach callers
        /// unless the stream also changes state.
        /// </summary>
        private void OnStreamError(Exception e)
        {
            LogInput($"{e.Message}");
        }

        /// <summary>
        /// Maps the public data type to the stream's type one to one; a value outside the six
        /// listed, such as a cast integer, falls back to quotes and does not throw.
        /// </summary>
        private static MarketdataType Convert(SelmeRenMarketDataType type)
        {
            return type switch
            {
                SelmeRenMarketDataType.Quote => MarketdataType.MSG_TYPE_QUOTE,
                SelmeRenMarketDataType.PriceData => MarketdataType.MSG_TYPE_PRICE_DATA,
                SelmeRenMarketDataType.Trade => MarketdataType.MSG_TYPE_TRADE,
                SelmeRenMarketDataType.OrderBook => MarketdataType.MSG_TYPE_ORDER_BOOK,
                SelmeRenMarketDataType.Limits => MarketdataType.MSG_TYPE_LIMITS,
                SelmeRenMarketDataType.Greeks => MarketdataType.MSG_TYPE_GREEKS,
                _ => MarketdataType.MSG_TYPE_QUOTE
            };
        }

        /// <summary>
        /// The null-conditional call reads the handler once, so nothing happens when there are no
        /// subscribers, and a handler removed at the same moment cannot cause a null reference.
        /// </summary>
        private void OnNewMessage(SelmeRenEventArgs args)
        {
            NewMessage?.Invoke(this, args);
        }

        /// <summary>
        /// Prefixes incoming traffic with a left-pointing arrow before passing it to DebugLog.
        /// </summary>
        private static void LogInput(string text)
        {
            DebugLog("<---------- " + text);
        }

        /// <summary>
        /// Prefixes outgoing traffic with a right-pointing arrow before passing it to DebugLog.
        /// </summary>
        private static void LogOutput(string text)
        {
            DebugLog("----------> " + text);
        }

        /// <summary>
        /// Set once by the static constructor and shared by every data request of all instances.
        /// </summary>
        internal static JsonSerializerSettings JsonSerializerSettings { get; }

        private static void DebugLog(string text)
        {
        }
    }
}
