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
}
