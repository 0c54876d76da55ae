namespace TradingPlatform.BusinessLayer;

public partial class TradingOperation
{
    /// <summary>Buying (the watchlist's order-entry buttons ask whether it is allowed).</summary>
    public static TradingOperation Buy { get; } = new(nameof(Buy));
}
