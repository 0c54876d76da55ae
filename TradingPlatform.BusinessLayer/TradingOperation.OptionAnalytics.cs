namespace TradingPlatform.BusinessLayer;

public partial class TradingOperation
{
    /// <summary>Placing an order (the option positions panel asks whether a paper leg may be placed): the operation
    /// Create under the panel's name.</summary>
    public static TradingOperation PlaceOrder => Create;
}
