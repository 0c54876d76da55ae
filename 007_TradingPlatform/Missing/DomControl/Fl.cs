// The order-type flags SmartViewStrings.ResolveFlag maps to its order labels (absent from the repository): the order's type
// id, as the order tools pass it (src/_/ScalperOrderTool.cs hands the labels an order's OrderTypeId); the core's limit, stop and stop
// limit type ids.
using TradingPlatform.BusinessLayer;

namespace CustomScalper.Settings
{
    internal static class Fl
    {
        public const string INE = OrderType.Limit;
        public const string INS = OrderType.Stop;
        public const string INZ = OrderType.StopLimit;
    }
}
