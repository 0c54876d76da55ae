namespace TradingPlatform.BusinessLayer;

public partial class TradingOperation
{
    /// <summary>Placing an order (the option positions panel asks whether a paper leg may be placed).</summary>
    public static TradingOperation PlaceOrder { get; } = new(nameof(PlaceOrder));

    /// <summary>Creating an order (the option watchlist's order buttons).</summary>
    public static TradingOperation CreateOrder { get; } = new(nameof(CreateOrder));
}
