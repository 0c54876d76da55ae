namespace TradingPlatform.BusinessLayer
{
    public partial class TradingOperation
    {
        // the chart renderers' operations (h/chartE): creating an order, trading at all, placing an order from anywhere
        public static TradingOperation CreateOrder { get; } = new(nameof(CreateOrder));
        public static TradingOperation Trading { get; } = new(nameof(Trading));
        public static TradingOperation GlobalOrderPlace { get; } = new(nameof(GlobalOrderPlace));
    }
}
