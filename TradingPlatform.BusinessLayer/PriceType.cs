namespace TradingPlatform.BusinessLayer;

/// <summary>A value of a history item, read through its indexer.</summary>
public enum PriceType
{
    Open,
    High,
    Low,
    Close,
    Volume,
    Ticks,
    OpenInterest,
    QuoteAssetVolume,
    FundingRate,
    Bid,
    Ask,
    BidSize,
    AskSize,
    Last,
    Mark,
    MarkPrice = Mark,
    Median,
    Typical,
    Weighted,
    Aggressor,
    AggressorFlag = Aggressor,
    TickDirection,
    BidTickDirection,
    AskTickDirection,
    /// <summary>The item's weight where it carries no volume (e.g. index or mark items).</summary>
    Weight,
    FundingRates = FundingRate,
    // the chart series' name (h/chartE): volume in US dollars
    VolumeUSD = 100,
}
