using Requests;
using IQFeedClient;

namespace IQFeedVendor
{
    /// <summary>
    /// The vendor's outgoing messages, written from IQFeedVendor's calls of IQFeedConnection.Submit. Each one is the
    /// vendor-side name of one of the part's request classes (Requests/*, BarRequests/*, IQFeedClient/Request.cs) and gives that
    /// request back from ToRequest; the connection writes its RawData to the channel it names.
    /// </summary>
    internal abstract class ClientRequestMessage
    {
        public abstract object ToRequest();
    }

    /// <summary>A watch/unwatch command for one symbol (no answer of its own).</summary>
    internal abstract class SymbolRequestMessage : ClientRequestMessage
    {
        public string Symbol { get; set; }
    }

    internal sealed class UpdateSymbolMessage : SymbolRequestMessage
    {
        public override object ToRequest() => new WatchRequest { Symbol = Symbol };
    }

    internal sealed class UnSubscribeMessage : SymbolRequestMessage
    {
        public override object ToRequest() => new RemoveWatchRequest { Symbol = Symbol };
    }

    internal sealed class Level2PriceWatchMessage : SymbolRequestMessage
    {
        public override object ToRequest() => new PriceLevelWatchRequest { Symbol = Symbol };
    }

    internal sealed class Level2OrderWatchMessage : SymbolRequestMessage
    {
        public override object ToRequest() => new MarketByOrderWatchRequest { Symbol = Symbol };
    }

    internal sealed class Level2PriceUnwatchMessage : SymbolRequestMessage
    {
        public override object ToRequest() => new Level2RemoveWatchRequest { Symbol = Symbol };
    }

    internal sealed class Level2OrderUnwatchMessage : SymbolRequestMessage
    {
        public override object ToRequest() => new Level2RemoveWatchRequest { Symbol = Symbol };
    }

    /// <summary>Streaming news headlines on/off, on the level 1 channel.</summary>
    internal sealed class NewsStartMessage : ClientRequestMessage
    {
        public override object ToRequest() => new NewsOnRequest();
    }

    internal sealed class NewsStopMessage : ClientRequestMessage
    {
        public override object ToRequest() => new NewsOffRequest();
    }

    /// <summary>A request that is answered under its RequestId.</summary>
    internal abstract class BaseQuery : ClientRequestMessage
    {
        public long RequestId { get; set; }
    }

    internal sealed class ExchangesRequestMessage : BaseQuery
    {
        public override object ToRequest() => new MarketsLookupRequest { RequestId = RequestId };
    }

    internal sealed class SymboltypesMessageScreen : BaseQuery
    {
        public override object ToRequest() => new SecurityTypesLookupRequest { RequestId = RequestId };
    }

    internal sealed class SearchFieldsMessage : BaseQuery
    {
        public string FieldToSearch { get; set; }
        public string SearchString { get; set; }
        public string FilterType { get; set; }
        public string FilterValue { get; set; }

        public override object ToRequest() => new SymbolFilterRequest
        {
            RequestId = RequestId, FieldToSearch = FieldToSearch, SearchString = SearchString, FilterType = FilterType, FilterValue = FilterValue
        };
    }

    internal abstract class ChainQuery : BaseQuery
    {
        public string Symbol { get; set; }
        public string MonthCodes { get; set; }
        public string Years { get; set; }
        public int? NearMonths { get; set; }
    }

    internal sealed class MarketSymbolsFeatureScreen : ChainQuery
    {
        public override object ToRequest() => new FutureChainRequest { RequestId = RequestId, Symbol = Symbol, MonthCodes = MonthCodes, Years = Years, NearMonths = NearMonths };
    }

    internal sealed class NonStandardMarketSymbolsScreen : ChainQuery
    {
        public override object ToRequest() => new SpreadChainRequest { RequestId = RequestId, Symbol = Symbol, MonthCodes = MonthCodes, Years = Years, NearMonths = NearMonths };
    }

    internal sealed class FutureOptionsChainScreen : ChainQuery
    {
        public string PutsCalls { get; set; }

        public override object ToRequest() => new OptionChainRequest { RequestId = RequestId, Symbol = Symbol, PutsCalls = PutsCalls, MonthCodes = MonthCodes, Years = Years, NearMonths = NearMonths };
    }

    internal sealed class OptionsChainNearMonthScreen : ChainQuery
    {
        public string PutsCalls { get; set; }
        public string IncludeNonStandardOptions { get; set; }

        public override object ToRequest() => new EquityOptionChainRequest
        {
            RequestId = RequestId, Symbol = Symbol, PutsCalls = PutsCalls, MonthCodes = MonthCodes, NearMonths = NearMonths, IncludeNonStandardOptions = IncludeNonStandardOptions
        };
    }

    internal sealed class TopicsScreenMessage : BaseQuery
    {
        public override object ToRequest() => new NewsListRequest { RequestId = RequestId };
    }

    internal sealed class NewsMessage : BaseQuery
    {
        public DateTime From { get; set; }
        public DateTime To { get; set; }
        public IEnumerable<string> Symbols { get; set; }
        public IEnumerable<string> Sources { get; set; }
        public int Limit { get; set; }

        public override object ToRequest() => new NewsHeadlinesRequest
        {
            RequestId = RequestId, From = From, To = To, Symbols = Symbols ?? Array.Empty<string>(), Sources = Sources ?? Array.Empty<string>(), Limit = Limit
        };
    }

    internal sealed class NewsArticleRequestMessage : BaseQuery
    {
        public string Id { get; set; }

        public override object ToRequest() => new NewsStoryRequest { RequestId = RequestId, Id = Id };
    }

    /// <summary>History requests; the arguments are those of the part's history request classes.</summary>
    internal abstract class HistoryMessageBase : BaseQuery
    {
    }

    internal sealed class HistoryTickRequestMessage : HistoryMessageBase
    {
        private readonly string symbol;
        private readonly DateTime from, to;
        private readonly int max, direction;

        public HistoryTickRequestMessage(string symbol, DateTime from, DateTime to, int maxDatapoints, int dataDirection)
        {
            this.symbol = symbol; this.from = from; this.to = to; max = maxDatapoints; direction = dataDirection;
        }

        public override object ToRequest() => new TicksByRangeRequest(symbol, from, to, max, direction) { RequestId = RequestId };
    }

    internal sealed class HistoryIntervalMessage : HistoryMessageBase
    {
        private readonly string symbol, intervalType;
        private readonly int interval, max, direction, label;
        private readonly DateTime from, to;

        public HistoryIntervalMessage(string symbol, int interval, DateTime from, DateTime to, int maxDatapoints, int dataDirection, string intervalType, int labelAtBeginning)
        {
            this.symbol = symbol; this.interval = interval; this.from = from; this.to = to; max = maxDatapoints; direction = dataDirection;
            this.intervalType = intervalType; label = labelAtBeginning;
        }

        public override object ToRequest() => new BarRequests.IntervalBarsByRangeRequest(symbol, interval, from, to, max, direction, intervalType, label) { RequestId = RequestId };
    }

    internal sealed class HistoryDayMessage : HistoryMessageBase
    {
        private readonly string symbol;
        private readonly DateTime from, to;
        private readonly int max, direction;

        public HistoryDayMessage(string symbol, DateTime from, DateTime to, int maxDatapoints, int dataDirection)
        {
            this.symbol = symbol; this.from = from; this.to = to; max = maxDatapoints; direction = dataDirection;
        }

        public override object ToRequest() => new DailyBarsByRangeRequest(symbol, from, to, max, direction) { RequestId = RequestId };
    }

    internal sealed class HistoryWeekMessage : HistoryMessageBase
    {
        private readonly string symbol;
        private readonly int count, direction, partial;

        public HistoryWeekMessage(string symbol, int maxDatapoints, int dataDirection, int includePartialDatapoint)
        {
            this.symbol = symbol; count = maxDatapoints; direction = dataDirection; partial = includePartialDatapoint;
        }

        public override object ToRequest() => new WeeklyBarsRequest(symbol, count, direction, partial) { RequestId = RequestId };
    }

    internal sealed class HistoryMonthMessage : HistoryMessageBase
    {
        private readonly string symbol;
        private readonly int count, direction, partial;

        public HistoryMonthMessage(string symbol, int maxDatapoints, int dataDirection, int includePartialDatapoint)
        {
            this.symbol = symbol; count = maxDatapoints; direction = dataDirection; partial = includePartialDatapoint;
        }

        public override object ToRequest() => new MonthlyBarsRequest(symbol, count, direction, partial) { RequestId = RequestId };
    }
}
