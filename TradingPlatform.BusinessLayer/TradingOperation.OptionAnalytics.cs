namespace TradingPlatform.BusinessLayer;

public partial class TradingOperation
{
    /// <summary>Placing an order (the option positions panel asks whether a paper leg may be placed).</summary>
    public static TradingOperation PlaceOrder { get; } = new(nameof(PlaceOrder));
}
