namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderType
{
    /// <summary>A stop order that becomes a market order (the Stop type, under the name 025 uses).</summary>
    public const string StopMarket = Stop;
}
