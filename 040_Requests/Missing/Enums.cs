namespace IQFeedClient
{
    /// <summary>The local port (channel) a request is written to; written from its callers in IQFeedSocket/Request.</summary>
    internal enum SocketChannel { Level1, Lookup, 낔냍, Chains, SecondaryLookup, Level2, Admin, 낔냨 }

    /// <summary>The kind of answer a lookup request gets; written from its callers.</summary>
    internal enum LookupResponseType { Codes, TradeConditions, FutureChain, Markets, SecurityTypes, OptionChain }
}

namespace Requests
{
    /// <summary>The local port (channel) a request is written to; the request classes' counterpart of IQFeedClient.SocketChannel.</summary>
    internal enum FeedSocketType { Level1, Level2, Lookup, Admin, News }

    /// <summary>The kind of answer a request gets; the request classes' counterpart of IQFeedClient.LookupResponseType.</summary>
    internal enum FeedResponseType { SymbolSearch, Ticks, IntervalBars, PeriodBars, NewsHeadlines, NewsList, NewsStory, AdminData }
}

namespace IQFeedVendor
{
    /// <summary>The source of an IQFeedValueSet; only that field names it (no member is used anywhere).</summary>
    internal enum 냯낦 { }
}
