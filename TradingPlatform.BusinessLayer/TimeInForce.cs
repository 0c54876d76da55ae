namespace TradingPlatform.BusinessLayer;

/// <summary>How long an order stays in the book.</summary>
public enum TimeInForce
{
    Day,
    GTC,
    IOC,
    FOK,
    GTD,
    Default,

    GoodTillCancel = GTC,
    ImmediateOrCancel = IOC,
    FillOrKill = FOK,
    GoodTillDate = GTD,
    Good_Till_Cancel = GTC,
    Immediate_or_Cancel = IOC,
    Fill_or_Kill = FOK,
    /// <summary>Executed at the session's opening auction.</summary>
    At_Open = 100,
    /// <summary>Executed at the session's closing auction.</summary>
    At_Close = 101,
    GoodTillDay = GTD,
    GoodForDay = Day,
    GoodTillCancelled = GTC,
    /// <summary>For the day, the pre- and post-market sessions included.</summary>
    ExtendedGoodForDay = 102,
    /// <summary>Until cancelled, the pre- and post-market sessions included.</summary>
    ExtendedGoodTillCancelled = 103,
    ATO = At_Open,
    ATC = At_Close,
    /// <summary>Good till a time of day.</summary>
    GTT = 105,
    UnknownTimeInForce = Default,
    /// <summary>Until the market crosses the order (never offered by the one-click panels).</summary>
    GoodTillCrossing = 104,
    // names 035's QUAREVIA vendor uses
    MOC = At_Close,
    // the chart quick order entry's names: none chosen; the buy-minus/sell-plus conditions
    Unknown = 200,
    BuyMinus = 201,
    SellPlus = 202,
}
