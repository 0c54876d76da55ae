namespace TradingPlatform.BusinessLayer;

public partial class TradingOperation
{
    /// <summary>Sending an order (the DOM ladder's order columns ask whether mouse trading may send one).</summary>
    public static TradingOperation SendOrder { get; } = new(nameof(SendOrder));
}
