// Stand-in for the TAI-PAN RTD client library (TPRAccess): the session with an RTD server (login, master data,
// search, charts, market depth) and the source of its push feed. Talks to the server over TPRProtocol.
using System.Text.Json.Nodes;

namespace TPRAccess
{
    public class TPRServerConnection
    {
        /// <summary>The port of an RTD server named without one.</summary>
        public const int DefaultPort = 7411;

        private const int ConnectTimeoutMs = 10000;

        private readonly string clientId;
        private TPRLineConnection connection;
        private string host;
        private int port;
        private string session;

        public TPRServerConnection(string clientId)
        {
            this.clientId = clientId;
        }

        public TPRClientLanguages ClientLanguage { get; set; }

        /// <summary>Why the last login failed (the server's text, or the connection error).</summary>
        public string LoginResultText { get; private set; }

        public bool LoggedIn => session != null;

        /// <summary>
        /// Opens the session with the RTD server named by <paramref name="server"/> ("host[:port]", its TCP/IP address),
        /// which checks the password. False with <see cref="LoginResultText"/> when it can't be reached or refuses.
        /// </summary>
        public bool Login(string server, string password)
        {
            Logout();
            LoginResultText = null;
            (host, port) = TPRProtocol.ParseServer(server, DefaultPort);
            try
            {
                connection = new TPRLineConnection(host, port, ConnectTimeoutMs);
                var data = connection.Request(new JsonObject
                {
                    ["op"] = "login",
                    ["clientId"] = clientId,
                    ["password"] = password,
                    ["language"] = ClientLanguage.ToString()
                });
                session = (string)data?["session"];
                return session != null;
            }
            catch (Exception ex)
            {
                LoginResultText = ex.Message;
                connection?.Dispose();
                connection = null;
                return false;
            }
        }

        public void Logout()
        {
            if (connection == null)
                return;
            try
            {
                if (session != null)
                    connection.Request(new JsonObject { ["op"] = "logout" });
            }
            catch (Exception)
            {
                // the server is gone already
            }
            connection.Dispose();
            connection = null;
            session = null;
        }

        /// <summary>The push feed of this session (not connected yet: ConnectFeed opens it).</summary>
        public TPRPushFeed GetPushFeed() => new TPRPushFeed(host, port, session);

        public TPRUserInfo GetUserInfo() => TPRProtocol.FromNode<TPRUserInfo>(Request("userinfo", new JsonObject()));

        /// <summary>
        /// Symbols matching the pattern (by <paramref name="searchType"/>), of the given security type (0: all) on the
        /// given exchange (0: all).
        /// </summary>
        public List<TPRSymbol> Search(TPRSearchTypes searchType, string pattern, long symbolType, long exchange)
            => TPRProtocol.FromNode<List<TPRSymbol>>(Request("search", new JsonObject
            {
                ["searchType"] = searchType.ToString(),
                ["pattern"] = pattern ?? string.Empty,
                ["symbolType"] = symbolType,
                ["exchange"] = exchange
            })) ?? new List<TPRSymbol>();

        public TPROptionsMatrix GetOptionsMatrix(int symbolNo)
            => TPRProtocol.FromNode<TPROptionsMatrix>(Request("options", new JsonObject { ["symbolNo"] = symbolNo }));

        /// <summary>Candles of <paramref name="periodMinutes"/> minutes from the given server time on.</summary>
        public TPRCandleList GetCandleChart(int symbolNo, int periodMinutes, DateTime from)
            => TPRProtocol.FromNode<TPRCandleList>(Request("candles", new JsonObject
            {
                ["symbolNo"] = symbolNo,
                ["period"] = periodMinutes,
                ["from"] = TPRProtocol.ToNode(from)
            }));

        /// <summary>The ticks of one kind (trades, bids or asks) between two server times.</summary>
        public List<TPRQuoteTick> GetIntradayChart(int symbolNo, DateTime from, DateTime to, TPRQuoteTypes quoteType)
            => TPRProtocol.FromNode<List<TPRQuoteTick>>(Request("intraday", new JsonObject
            {
                ["symbolNo"] = symbolNo,
                ["from"] = TPRProtocol.ToNode(from),
                ["to"] = TPRProtocol.ToNode(to),
                ["quoteType"] = quoteType.ToString()
            })) ?? new List<TPRQuoteTick>();

        public TPRMarketDepth GetMarketDepth(int symbolNo)
            => TPRProtocol.FromNode<TPRMarketDepth>(Request("depth", new JsonObject { ["symbolNo"] = symbolNo }));

        private JsonNode Request(string op, JsonObject message)
        {
            var current = connection ?? throw new InvalidOperationException("Not logged in to the RTD server");
            message["op"] = op;
            return current.Request(message);
        }
    }
}
