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
    ChartPrice = 400, // the alert lines: the price the chart shows
    StartPrice = 401, // the alert lines: the price at the line's start
    MidPoint = 402, // the alert lines: the bid/ask midpoint
    // the chart series' name: volume in US dollars
    VolumeUSD = 100,
    Delta = 410, // the chart ruler's delta: buy minus sell volume of the bar's volume analysis
}
