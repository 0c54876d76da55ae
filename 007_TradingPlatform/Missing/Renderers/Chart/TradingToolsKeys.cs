// Chart centre: names the trading tools renderer uses and no file defines: the id suffixes of an order's
// take-profit and stop-loss views (as the bracket view builds its id), the order parameter of a reduce-only order
// (the name the vendors give the setting) and the plugin that confirms a placement (opened by name; none in the build
// registers it).
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public sealed partial class ChartTradingToolsRenderer
    {
        private const string TP_SUFFIX = "_TP";
        private const string SL_SUFFIX = "_SL";
    }

    internal static class OrderParameterKeys
    {
        public const string REDUCE_ONLY = "Reduce-Only";
    }

    internal static class ApplicationPlugins
    {
        public const string PlaceOrderConfirm = "PlaceOrderConfirm";
    }
}
