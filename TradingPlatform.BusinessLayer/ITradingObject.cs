namespace TradingPlatform.BusinessLayer;

/// <summary>A trading object of one symbol and account (a position, a trade).</summary>
public partial interface ITradingObject
{
    Symbol Symbol { get; }
    Account Account { get; }
}
