/*
 * Derives a level from a history item's Value plus an offset, optionally scaled by the item's
 * MPDCoefficient and a multiplier.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    static class VwapLevelCalculator
    {
        internal static double GetLevel(TradingPlatform.BusinessLayer.Abstractions.IVwapHistoryItem item, double offset)
        {
            return item.Value + offset;
        }

        internal static double GetLevel(TradingPlatform.BusinessLayer.Abstractions.IVwapHistoryItem item, double offset, int multiplier)
        {
            // For example, Value 100, offset 0.5, MPDCoefficient 2 and multiplier -1 give 100 +
            // 0.5 * 2 * -1 = 99.
            return item.Value + offset * item.MPDCoefficient * multiplier;
        }
    }
}
