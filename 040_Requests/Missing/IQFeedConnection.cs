using System.Collections.Concurrent;
using System.Globalization;
using IQFeedVendor.IQFeedApi;
using Requests;
using TradingPlatform.BusinessLayer;
using IQFeedClient;

namespace IQFeedVendor
{
    /// <summary>
    /// The vendor's one connection to the local feed client (the field IQFeedVendor.parcer), written from its callers:
    /// Connect starts or reuses the client (IQFeedProcessManager) and opens the part's IQFeedSocket on the level 1,
    /// lookup, level 2 and admin channels; Submit writes the RawData of the part's request classes to the channel they
    /// name; every line received is parsed into a BaseClientLibraryMessage for the handlers.
    /// Replies on the lookup channel carry the request id in field 0 and are read by the kind of the request that was
    /// sent under that id; field 1 "END" ends a reply and "ERROR" fails it. Streaming lines carry their kind in field 0.
    /// </summary>
    internal sealed class IQFeedConnection
    {
        internal const string EndTag = "END";
        internal const string ErrorTag = "ERROR";
        internal const string QuoteTag = "QUOTE";
        internal const string FundamentalTag = "FUND";
        internal const string NotFoundTag = "NOTFOUND";
        internal const string NewsTag = "NEWS";
        internal const string TradeTag = "TRADE";
        internal const string OrderTag = "ORDER";
        internal const string OrderDeleteTag = "ORDERDEL";
        internal const string LevelTag = "LEVEL";
        internal const string LevelDeleteTag = "LEVELDEL";

        /// <summary>False where the feed client is not started here (a stand-in listens on the ports instead).</summary>
        public static bool StartClientProcess { get; set; } = true;

        private readonly object handlersLock = new();
        private readonly List<Action<BaseClientLibraryMessage>> handlers = new();
        private readonly ConcurrentDictionary<long, object> pending = new();
        private readonly Dictionary<SocketChannel, IQFeedSocket> sockets = new();
        private IQFeedProcessManager processManager;

        public IQFeedConnection()
        {
            foreach (var type in new[] { SocketChannel.Level1, SocketChannel.Lookup, SocketChannel.Level2, SocketChannel.Admin })
            {
                var socket = new IQFeedSocket(type);
                var channel = type;
                socket.MessageReceived += fields => OnLine(channel, fields);
                sockets[type] = socket;
            }
        }

        public bool Connected => sockets[SocketChannel.Level1].Connected && sockets[SocketChannel.Lookup].Connected && sockets[SocketChannel.Level2].Connected;

        public void AddMessageHandler(Action<BaseClientLibraryMessage> handler)
        {
            lock (handlersLock)
                handlers.Add(handler);
        }

        public void RemoveMessageHandler(Action<BaseClientLibraryMessage> handler)
        {
            lock (handlersLock)
                handlers.Remove(handler);
        }

        /// <summary>
        /// Starts the client, opens admin first and asks it for stats, then the data channels; waits up to 5 s for the
        /// client's status (the vendor checks its version next). A failing step throws.
        /// </summary>
        public void Connect(string user, string password, CancellationToken cancellationToken)
        {
            if (StartClientProcess)
            {
                processManager = new IQFeedProcessManager();
                if (!processManager.Start(user, password, cancellationToken))
                    throw new Exception(a.g.냑());
            }

            cancellationToken.ThrowIfCancellationRequested();

            var statusReceived = new ManualResetEventSlim(false);
            void OnStatus(BaseClientLibraryMessage m)
            {
                if (m is DesktopWorkerStatusMessage)
                    statusReceived.Set();
            }

            AddMessageHandler(OnStatus);
            try
            {
                var admin = sockets[SocketChannel.Admin];
                if (admin.Connect())
                    admin.Send(new AdminCommandRequest().RawData);

                if (!sockets[SocketChannel.Level1].Connect())
                    throw new Exception(a.g.낞());
                if (!sockets[SocketChannel.Level2].Connect())
                    throw new Exception(a.g.낮());
                if (!sockets[SocketChannel.Lookup].Connect())
                    throw new Exception(a.g.낒낿());

                if (admin.Connected)
                    statusReceived.Wait(TimeSpan.FromSeconds(5), cancellationToken);
            }
            finally
            {
                RemoveMessageHandler(OnStatus);
            }
        }

        public void Disconnect()
        {
            foreach (var socket in sockets.Values)
                if (socket.Connected)
                    socket.Disconnect();

            pending.Clear();
            processManager?.Stop();
        }

        /// <summary>Writes a request (a vendor message or one of the part's request classes) to its channel.</summary>
        public void Submit(object message)
        {
            var request = message is ClientRequestMessage clientRequest ? clientRequest.ToRequest() : message;

            switch (request)
            {
                case RequestBase requestBase:
                    pending[requestBase.RequestId] = request;
                    Send(Channel(requestBase.SocketType), requestBase.RawData);
                    break;
                case CommandRequest command:
                    Send(Channel(command.SocketType), command.RawData);
                    break;
                case LookupRequest lookup:
                    pending[lookup.RequestId] = request;
                    Send(lookup.SocketType, lookup.RawData);
                    break;
                case IQFeedRequest feedRequest:
                    Send(feedRequest.SocketType, feedRequest.RawData);
                    break;
                default:
                    throw new ArgumentException(a.g.낒낭());
            }
        }

        private void Send(SocketChannel type, string line)
        {
            // The lookup family (chains, secondary lookup) shares the lookup port.
            if (type is SocketChannel.낔냍 or SocketChannel.Chains or SocketChannel.SecondaryLookup or SocketChannel.낔냨)
                type = SocketChannel.Lookup;

            sockets[type].Send(line);
        }

        private static SocketChannel Channel(FeedSocketType type) => type switch
        {
            FeedSocketType.Level1 => SocketChannel.Level1,
            FeedSocketType.Level2 => SocketChannel.Level2,
            FeedSocketType.Admin => SocketChannel.Admin,
            _ => SocketChannel.Lookup
        };

        private void Raise(BaseClientLibraryMessage message)
        {
            Action<BaseClientLibraryMessage>[] list;
            lock (handlersLock)
                list = handlers.ToArray();

            foreach (var handler in list)
                handler(message);
        }

        private void OnLine(SocketChannel channel, string[] fields)
        {
            if (fields.Length == 0)
                return;

            var message = channel switch
            {
                SocketChannel.Admin => ParseAdmin(fields),
                SocketChannel.Lookup => ParseReply(fields),
                _ => ParseStream(fields)
            };

            if (message != null)
                Raise(message);
        }

        /// <summary>The admin stats line, read by the part's IQAdminStatsMessage.</summary>
        private static BaseClientLibraryMessage ParseAdmin(string[] fields)
        {
            if (fields.Length <= 1 || fields[0] != a.g.낒냓() || fields[1] != a.g.낒냷())
                return null;

            var stats = new IQAdminStatsMessage(fields);
            return new DesktopWorkerStatusMessage
            {
                Version = stats.FeedVersion,
                NetworkStatus = stats.Status == a.g.냀() ? "Connected" : stats.Status,
                Host = stats.ServerIp,
                DownloadTime = stats.SecondsSinceLastUpdate
            };
        }

        private BaseClientLibraryMessage ParseReply(string[] f)
        {
            if (!long.TryParse(f[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out var id) || !pending.TryGetValue(id, out var request))
                return null;

            if (f.Length > 1 && f[1] == EndTag)
            {
                pending.TryRemove(id, out _);
                return new FinishResponseMessage { RequestId = id };
            }

            if (f.Length > 1 && f[1] == ErrorTag)
            {
                pending.TryRemove(id, out _);
                return new IngoingResponseMessage { RequestId = id, ErrorMessage = f.Length > 2 ? f[2] : string.Empty };
            }

            switch (request)
            {
                case MarketsLookupRequest:
                    return new ExchangeListMessage { RequestId = id, ExchangeId = Int(f, 1) ?? 0, ExchangeName = Str(f, 2) };
                case SecurityTypesLookupRequest:
                    return new SymbolTypeMessage { RequestId = id, SymbolTypeId = Int(f, 1) ?? 0, SymbolTypeName = Str(f, 2) };
                case SymbolSearchRequest:
                    return new SymbolDetailsMessage { RequestId = id, Symbol = Str(f, 1), Exchange = Int(f, 2) ?? 0, SymbolType = Int(f, 3) ?? 0, Type = Str(f, 4) };
                case FutureChainRequest or SpreadChainRequest:
                    return new SymbolListMessage { RequestId = id, Symbols = f.Skip(1).Where(s => s.Length > 0).ToList() };
                case OptionChainRequest or EquityOptionChainRequest:
                {
                    // Calls, then ":" and the puts.
                    var split = Array.IndexOf(f, ":");
                    var calls = split < 0 ? f.Skip(1) : f.Skip(1).Take(split - 1);
                    var puts = split < 0 ? Enumerable.Empty<string>() : f.Skip(split + 1);
                    return new OptionChainMessage { RequestId = id, Calls = calls.Where(s => s.Length > 0).ToList(), Puts = puts.Where(s => s.Length > 0).ToList() };
                }
                case TicksByRangeRequest or TicksByCountRequest or TicksByDaysRequest:
                    return new HistoryListLastTickMessage
                    {
                        RequestId = id, DateTime = Time(f, 1), Last = Dbl(f, 2) ?? 0, Size = Lng(f, 3) ?? 0, Bid = Dbl(f, 4) ?? double.NaN, Ask = Dbl(f, 5) ?? double.NaN,
                        LastExchangeCondition = Int(f, 6) ?? 0
                    };
                case IntervalBarsRequest:
                    return new HistoryIntervalBarMessage
                    {
                        RequestId = id, DateTime = Time(f, 1), Open = Dbl(f, 2) ?? 0, High = Dbl(f, 3) ?? 0, Low = Dbl(f, 4) ?? 0, Close = Dbl(f, 5) ?? 0,
                        TotalVolume = Lng(f, 6) ?? 0, Ticks = Lng(f, 7) ?? 0
                    };
                case PeriodBarsRequest:
                    return new HistoryListMessage
                    {
                        RequestId = id, DateTime = Time(f, 1), Open = Dbl(f, 2) ?? 0, High = Dbl(f, 3) ?? 0, Low = Dbl(f, 4) ?? 0, Close = Dbl(f, 5) ?? 0,
                        TotalVolume = Lng(f, 6) ?? 0, OpenInterest = Lng(f, 7) ?? 0
                    };
                case NewsListRequest:
                    return new NewsTypesMessage { RequestId = id, GroupType = Str(f, 1), News = Str(f, 2), Name = Str(f, 3) };
                case NewsHeadlinesRequest:
                    return new NewsListMessage { RequestId = id, Type = Str(f, 1), ArticleId = Str(f, 2), symbols = Str(f, 3) ?? string.Empty, timestamp = TimeOrNull(f, 4), Story = Str(f, 5) };
                case NewsStoryRequest:
                    return new NewsArticleMessage { RequestId = id, Story = string.Join(",", f.Skip(1)) };
                default:
                    return null;
            }
        }

        private static BaseClientLibraryMessage ParseStream(string[] f)
        {
            switch (f[0])
            {
                case QuoteTag:
                    return new QuoteMessage
                    {
                        Symbol = Str(f, 1), UpdatedFields = Str(f, 2), Bid = Dbl(f, 3), BidSize = Dbl(f, 4), Ask = Dbl(f, 5), AskSize = Dbl(f, 6),
                        LastPrice = Dbl(f, 7), LastSize = Dbl(f, 8), Date = Date(f, 9), Time = Span(f, 10), Open = Dbl(f, 11), High = Dbl(f, 12),
                        Low = Dbl(f, 13), PreviousClose = Dbl(f, 14), SettlementPrice = Dbl(f, 15), Volume = Lng(f, 16), Trades = Lng(f, 17),
                        OpenInterest = Dbl(f, 18), TradeCondition = Int(f, 19)
                    };
                case FundamentalTag:
                    return new SymbolInfoMessage
                    {
                        Symbol = Str(f, 1), Exchange = Str(f, 2), MinTick = Dbl(f, 3), Precision = Int(f, 4), TickSize = Dbl(f, 5), StrikePrice = Dbl(f, 6),
                        ExpirationDate = Date(f, 7), CurrencyCode = Str(f, 8), TimeZoneStartTime = Span(f, 9), TimeZoneEndTime = Span(f, 10),
                        Volume = Lng(f, 11), AverageVolume = Lng(f, 12), Open = Dbl(f, 13), NetChange = Dbl(f, 14)
                    };
                case NotFoundTag:
                    return new SymbolNotFoundMessage { Symbol = Str(f, 1) };
                case TradeTag:
                    return new TradeMessage { Market = Str(f, 1) };
                case NewsTag:
                    return new NewsListMessage { IsStreaming = true, Type = Str(f, 1), ArticleId = Str(f, 2), symbols = Str(f, 3) ?? string.Empty, timestamp = TimeOrNull(f, 4), Story = Str(f, 5) };
                case OrderTag:
                    return new UpdatePriceLevelMessage
                    {
                        Symbol = Str(f, 1), Side = Str(f, 2), Price = Dbl(f, 3) ?? 0, Size = Lng(f, 4) ?? 0, OrderId = Lng(f, 5) ?? 0, Market = Str(f, 6), Date = Date(f, 7), Time = Span(f, 8)
                    };
                case OrderDeleteTag:
                    return new DeletePriceLevelMessage { Symbol = Str(f, 1), Side = Str(f, 2), OrderId = Lng(f, 3) ?? 0, Date = Date(f, 4), Time = Span(f, 5) };
                case LevelTag:
                    return new VanishPriceLevelMessage { Symbol = Str(f, 1), Side = Str(f, 2), Price = Dbl(f, 3) ?? 0, Size = Lng(f, 4) ?? 0, Date = Date(f, 5), Time = Span(f, 6) };
                case LevelDeleteTag:
                    return new RefreshVanishMessage { Symbol = Str(f, 1), Side = Str(f, 2), Price = Dbl(f, 3) ?? 0, Date = Date(f, 4), Time = Span(f, 5) };
                default:
                    return null;
            }
        }

        private static string Str(string[] f, int i) => i < f.Length ? f[i] : null;

        private static int? Int(string[] f, int i) => IQParser.ParseInt(Str(f, i));

        private static long? Lng(string[] f, int i) => IQParser.ParseLong(Str(f, i));

        private static double? Dbl(string[] f, int i) => IQParser.ParseDouble(Str(f, i));

        private static TimeSpan? Span(string[] f, int i) => IQParser.ParseTimeSpan(Str(f, i));

        private static DateTime? Date(string[] f, int i) => IQParser.ParseDateTime(Str(f, i))?.Date;

        private static DateTime? TimeOrNull(string[] f, int i) => IQParser.ParseDateTime(Str(f, i)) is { } t ? DateTime.SpecifyKind(t, DateTimeKind.Unspecified).ParseStockDateTime() : null;

        /// <summary>History times are exchange times; they are handed on as UTC.</summary>
        private static DateTime Time(string[] f, int i) => TimeOrNull(f, i) ?? default;
    }
}
