namespace IQFeedVendor
{
    /// <summary>
    /// What IQFeedConnection raises to the vendor's OnMessage: replies under a request id and streaming updates,
    /// parsed from the feed's comma-separated lines. Written from IQFeedVendor's handlers (members it reads only).
    /// </summary>
    internal abstract class BaseClientLibraryMessage
    {
    }

    internal abstract class ResponseMessage : BaseClientLibraryMessage
    {
        public long RequestId { get; set; }
    }

    /// <summary>Error reply: ends the request.</summary>
    internal sealed class IngoingResponseMessage : ResponseMessage
    {
        public string ErrorMessage { get; set; }
    }

    /// <summary>End of a reply.</summary>
    internal sealed class FinishResponseMessage : ResponseMessage
    {
    }

    internal sealed class ExchangeListMessage : ResponseMessage
    {
        public int ExchangeId { get; set; }
        public string ExchangeName { get; set; }
    }

    internal sealed class SymbolTypeMessage : ResponseMessage
    {
        public int SymbolTypeId { get; set; }
        public string SymbolTypeName { get; set; }
    }

    internal sealed class SymbolDetailsMessage : ResponseMessage
    {
        public string Symbol { get; set; }
        public int Exchange { get; set; }
        public int SymbolType { get; set; }
        public string Type { get; set; }
    }

    internal sealed class SymbolListMessage : ResponseMessage
    {
        public List<string> Symbols { get; set; }
    }

    internal sealed class OptionChainMessage : ResponseMessage
    {
        public List<string> Calls { get; set; } = new();
        public List<string> Puts { get; set; } = new();
    }

    internal sealed class HistoryListLastTickMessage : ResponseMessage
    {
        public DateTime DateTime { get; set; }
        public double Last { get; set; }
        public long Size { get; set; }
        public double Bid { get; set; }
        public double Ask { get; set; }
        public int LastExchangeCondition { get; set; }
    }

    internal sealed class HistoryIntervalBarMessage : ResponseMessage
    {
        public DateTime DateTime { get; set; }
        public double Open { get; set; }
        public double High { get; set; }
        public double Low { get; set; }
        public double Close { get; set; }
        public long TotalVolume { get; set; }
        public long Ticks { get; set; }
    }

    internal sealed class HistoryListMessage : ResponseMessage
    {
        public DateTime DateTime { get; set; }
        public double Open { get; set; }
        public double High { get; set; }
        public double Low { get; set; }
        public double Close { get; set; }
        public long TotalVolume { get; set; }
        public long OpenInterest { get; set; }
    }

    internal sealed class NewsTypesMessage : ResponseMessage
    {
        public string GroupType { get; set; }
        public string News { get; set; }
        public string Name { get; set; }
    }

    internal sealed class NewsListMessage : ResponseMessage
    {
        public bool IsStreaming { get; set; }
        public string Type { get; set; }
        public string ArticleId { get; set; }
        public string symbols { get; set; } = string.Empty;
        public DateTime? timestamp { get; set; }
        public string Story { get; set; }
    }

    internal sealed class NewsArticleMessage : ResponseMessage
    {
        public string Story { get; set; }
    }

    /// <summary>Level 1 update; UpdatedFields names the parts that changed (see IQFeedVendor.OnMessage).</summary>
    internal sealed class QuoteMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
        public string UpdatedFields { get; set; }
        public double? Bid { get; set; }
        public double? BidSize { get; set; }
        public double? Ask { get; set; }
        public double? AskSize { get; set; }
        public double? LastPrice { get; set; }
        public double? LastSize { get; set; }
        public DateTime? Date { get; set; }
        public TimeSpan? Time { get; set; }
        public double? Open { get; set; }
        public double? High { get; set; }
        public double? Low { get; set; }
        public double? PreviousClose { get; set; }
        public double? SettlementPrice { get; set; }
        public long? Volume { get; set; }
        public long? Trades { get; set; }
        public double? OpenInterest { get; set; }
        public int? TradeCondition { get; set; }
    }

    /// <summary>Fundamental data of one symbol.</summary>
    internal sealed class SymbolInfoMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
        public string Exchange { get; set; }
        public double? MinTick { get; set; }
        public int? Precision { get; set; }
        public double? TickSize { get; set; }
        public double? StrikePrice { get; set; }
        public DateTime? ExpirationDate { get; set; }
        public string CurrencyCode { get; set; }
        public TimeSpan? TimeZoneStartTime { get; set; }
        public TimeSpan? TimeZoneEndTime { get; set; }
        public long? Volume { get; set; }
        public long? AverageVolume { get; set; }
        public double? PercentOff { get; set; }
        public double? Open { get; set; }
        public long? PreviousVolume { get; set; }
        public double? NetChange { get; set; }
        public double? PriceEarningsRatio { get; set; }
        public double? HumanEarningsRatio { get; set; }
        public DateTime? OptionExpDate { get; set; }
        public DateTime? FutureExpirationDate { get; set; }
        public string FractionDisplayCode { get; set; }
        public string PriceFormatCode { get; set; }
        public string SymbolRoot { get; set; }
        public long? UnknownLongValueOne { get; set; }
        public bool? FundamentalAvailable { get; set; }
        public string Currency { get; set; }
        public int? Delay { get; set; }
        public double? UnknownDoubleValueOne { get; set; }
        public DateTime? DateTimeValueOne { get; set; }
        public DateTime? DateTimeValueTwo { get; set; }
        public double? UnknownDoubleValueTwo { get; set; }
        public long? UnknownLongValueTwo { get; set; }
        public long? RecentDailyVolume { get; set; }
        public long? UnknownLongValueThree { get; set; }
        public bool? UnknownBooleanValueOne { get; set; }
    }

    internal sealed class SymbolNotFoundMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
    }

    /// <summary>A trade executed through the feed client (the vendor refuses those).</summary>
    internal sealed class TradeMessage : BaseClientLibraryMessage
    {
        public string Market { get; set; }
    }

    internal sealed class DesktopConfigurationMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
    }

    /// <summary>The feed client's status, built from the admin channel's stats line (IQAdminStatsMessage).</summary>
    internal sealed class DesktopWorkerStatusMessage : BaseClientLibraryMessage
    {
        public Version Version { get; set; }
        public string NetworkStatus { get; set; }
        public string Host { get; set; }
        public double? DownloadTime { get; set; }
    }

    /// <summary>Level 2 by order: a new or changed order.</summary>
    internal sealed class UpdatePriceLevelMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
        public string Side { get; set; }
        public double Price { get; set; }
        public long Size { get; set; }
        public long OrderId { get; set; }
        public string Market { get; set; }
        public DateTime? Date { get; set; }
        public TimeSpan? Time { get; set; }
    }

    internal sealed class DeletePriceLevelMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
        public string Side { get; set; }
        public long OrderId { get; set; }
        public DateTime? Date { get; set; }
        public TimeSpan? Time { get; set; }
    }

    /// <summary>Level 2 by price: a price level set.</summary>
    internal sealed class VanishPriceLevelMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
        public string Side { get; set; }
        public double Price { get; set; }
        public long Size { get; set; }
        public DateTime? Date { get; set; }
        public TimeSpan? Time { get; set; }
    }

    /// <summary>Level 2 by price: a price level removed.</summary>
    internal sealed class RefreshVanishMessage : BaseClientLibraryMessage
    {
        public string Symbol { get; set; }
        public string Side { get; set; }
        public double Price { get; set; }
        public DateTime? Date { get; set; }
        public TimeSpan? Time { get; set; }
    }

    [Flags]
    internal enum SubscibeType
    {
        None = 0,
        Level1 = 1,
        Level2 = 2,
        Trades = 4
    }

    /// <summary>What the platform holds for one symbol and the last bid/ask seen.</summary>
    internal sealed class SubscribeInfo
    {
        public SubscibeType SubscibeLevel { get; set; }
        public double? LastBid { get; set; }
        public double? LastBidSize { get; set; }
        public double? LastAsk { get; set; }
        public double? LastAskSize { get; set; }
    }

    /// <summary>One news subscription: its id, the symbols (none = all) and the sources it wants.</summary>
    internal sealed class NewsSubscription
    {
        public NewsSubscription(string subscribeId, IEnumerable<string> symbols, IEnumerable<string> sources)
        {
            SubscribeId = subscribeId;
            Symbols = symbols?.ToArray() ?? Array.Empty<string>();
            Sources = sources?.ToArray() ?? Array.Empty<string>();
        }

        public string SubscribeId { get; }
        public string[] Symbols { get; }
        public string[] Sources { get; }
    }
}
