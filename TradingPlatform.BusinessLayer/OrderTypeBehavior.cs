namespace TradingPlatform.BusinessLayer;

/// <summary>How an order type works in the book.</summary>
public enum OrderTypeBehavior
{
    Market,
    Limit,
    Stop,
    StopLimit,
    TrailingStop,

    /// <summary>The plain order of one-click panels (no price given): a market order.</summary>
    Regular = Market,
    TrailingOrder = TrailingStop, // the positions panel's name
    MarketOrder = Market, // the trading signals panel's name (046)
    /// <summary>An order held until a price triggers it (the copy-trading panel, lct); a kind of its own.</summary>
    TriggerByPrice = 10,
    // the option analytics panels' kinds (no vendor here sends them; their price is not shown)
    Undefined,
    Guided,
    Iceberg,
    Algo,
    OTO,
}
