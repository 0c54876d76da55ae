// Chart trading overlay: the holder the SL/TP tool (src/OrderTools/SlTpTradingTool.cs) reads
// its rule name, id parts and confirmation texts from; absent from the repository. The id parts are the renderer's
// (an order's bracket tools are found under the order's id + "_SL"/"_TP", as ChartTradingToolsRenderer and the order
// tool OrderTradingToolView look them up); the rule name and the texts are hidden: markers.
namespace TradingTools
{
    internal static class MembersResolver
    {
        public const string IdSeparator = "_";
        public const string i_stoploss = "SL";
        public const string i_takeprofit = "TP";
        public static string TradingRuleName => "{MembersResolver.TradingRuleName}";
        public static string ConfirmationCaption => "{MembersResolver.ConfirmationCaption}";
        public static string EmptyPositionId => "{MembersResolver.EmptyPositionId}";
        public static string ConfirmationSuffix => "{MembersResolver.ConfirmationSuffix}";
    }
}
