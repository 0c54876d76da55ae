namespace 냯
{
    /// <summary>The local port (channel) a request is written to; written from its callers in IQFeedSocket/Request.</summary>
    internal enum 냯넁 { 낔냳, 낔냉, 낔냍, 낔냰, 낔냺, 낔넋, 낔넆, 낔냨 }

    /// <summary>The kind of answer a lookup request gets; written from its callers.</summary>
    internal enum 냯냟 { 낔낞, 낔냅, 낔냙, 낔냲, 낔넂, 낔넅 }
}

namespace Requests
{
    /// <summary>The local port (channel) a request is written to, named form of 냯넁.</summary>
    internal enum FeedSocketType { Level1, Level2, Lookup, Admin, News }

    /// <summary>The kind of answer a request gets, named form of 냯냟.</summary>
    internal enum FeedResponseType { SymbolSearch, Ticks, IntervalBars, PeriodBars, NewsHeadlines, NewsList, NewsStory, AdminData }
}

namespace IQFeedVendor
{
    /// <summary>The source of an IQFeedValueSet; only that field names it (no member is used anywhere).</summary>
    internal enum 냯낦 { }
}
