namespace TradingPlatform.BusinessLayer;

/// <summary>Which quote stream of a symbol is subscribed. Level1 stands for Quote and BidAsk for Level2 (the depth), as callers name them both.</summary>
public enum SubscribeQuoteType
{
    Quote,
    Level2,
    Last,
    Mark,
    Level1 = Quote,
    BidAsk = Level2,
    LevelLast = Last,
    MarkPrice = Mark,
    Trade = Last,
    LastTrade = Last,
    Level2Quote = Level2,
    OneLevel = Quote,
    AllLevels = Level2,
    MarketDepth = Level2,
    Terminal = Quote,
    DOM = Level2,
    AllLast = Last,
    Ticks = Last,
    // names 035's QUAREVIA vendor uses
    COB = Quote,
}
