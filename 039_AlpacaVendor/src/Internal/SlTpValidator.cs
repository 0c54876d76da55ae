/*
 * Rejects an order request that carries both stop-loss and take-profit items. A null or empty list
 * counts as absent, so one kind alone, or neither, is valid.
 */
using TradingPlatform.BusinessLayer;

namespace AlpacaVendor.Internal
{
    internal static class SlTpValidator
    {
        public static ValidateResult Validate(List<SlTpHolder> stopLossItems, List<SlTpHolder> takeProfitItems)
        {
            // Built on every call but returned only when both lists have items.
            ValidateResult notValidResult = ValidateResult.NotValid(a.g.났());
            bool hasStopLoss = stopLossItems != null && stopLossItems.Count > 0;
            bool hasTakeProfit = takeProfitItems != null && takeProfitItems.Count > 0;
            if (hasStopLoss &&
                hasTakeProfit)
            {
                return notValidResult;
            }
            return ValidateResult.Valid;
        }
    }
}
