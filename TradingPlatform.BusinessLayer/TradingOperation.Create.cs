namespace TradingPlatform.BusinessLayer
{
    public partial class TradingOperation
    {
        /// <summary>Creating (placing) an order (the chart asks whether its order entry may place one).</summary>
        public static TradingOperation Create { get; } = new(nameof(Create));
    }

    /// <summary>The names of the trading rules the chart asks about.</summary>
    public static class TradingRulesHelper
    {
        /// <summary>The rule placing an order is checked against (the operation Create's).</summary>
        public static string GetPlaceOrderRule() => TradingOperation.Create.Name;
    }
}
