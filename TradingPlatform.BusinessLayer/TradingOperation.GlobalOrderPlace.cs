namespace TradingPlatform.BusinessLayer
{
    public partial class TradingOperation
    {
        // the chart renderers' operations: creating an order (the chart's Create under its other name), trading at
        // all, placing an order from anywhere
        public static TradingOperation CreateOrder => Create;
        public static TradingOperation Trading { get; } = new(nameof(Trading));
        public static TradingOperation GlobalOrderPlace { get; } = new(nameof(GlobalOrderPlace));
    }
}
