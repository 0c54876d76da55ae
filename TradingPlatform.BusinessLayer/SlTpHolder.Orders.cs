namespace TradingPlatform.BusinessLayer;

public partial class SlTpHolder
{
    /// <summary>A stop-loss at a price (the orders panel's quick SL).</summary>
    public static SlTpHolder CreateSL(double price) => CreateSL(price, PriceMeasurement.Absolute);
}
