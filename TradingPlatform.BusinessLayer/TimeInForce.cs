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
}
