/*
 * Maps the input order type to an order type identifier string: Limit gives "Limit", and any other
 * value gives "Market".
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace RangeBreakoutStrategy
{
    internal static class Extensions
    {
        public static string ToOrderTypeId(this InputOrderType inputOrderType)
        {
            return inputOrderType == InputOrderType.Limit ? "Limit" : "Market";
        }
    }
}
