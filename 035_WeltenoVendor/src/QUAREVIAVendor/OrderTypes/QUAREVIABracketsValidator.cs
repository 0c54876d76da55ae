/*
 * Checks that stop-loss and take-profit brackets pair up by position and quantity. A lone SL or a
 * lone TP with nothing on the other side passes at once. Otherwise, two non-empty lists must have
 * equal length and equal quantities index by index. A side that is null or empty never causes a
 * failure.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace QUAREVIAVendor.OrderTypes
{
    /// <summary>
    /// Валидация Brackets для QUAREVIA
    /// </summary>
    internal static class QUAREVIABracketsValidator
    {
        /// <summary>
        /// Валидация
        /// </summary>
        /// <param name="stopLossItems">SL Items</param>
        /// <param name="takeProfitItems">TP Items</param>
        /// <returns></returns>
        public static ValidateResult Validate(List<SlTpHolder> stopLossItems, List<SlTpHolder> takeProfitItems)
        {
            // One message is built up front and returned by both failing checks.
            var error = ValidateResult.NotValid("Each SL must have a TP paired with the same Qty. Please check that the number of SL is the same as the number of TP and also the Qty is the same.");

            if (stopLossItems is { Count: 1 } && (takeProfitItems is null || takeProfitItems.Count == 0) ||
                takeProfitItems is { Count: 1 } && (stopLossItems is null || stopLossItems.Count == 0))
                return ValidateResult.Valid;

            if (stopLossItems != null && takeProfitItems != null)
            {
                // Requires both lists to be non-empty, so 2 SL with 0 TP passes, while 2 SL with 3
                // TP fails.
                if (stopLossItems.Count > 0 && takeProfitItems.Count > 0 && stopLossItems.Count != takeProfitItems.Count)
                    return error;

                if (stopLossItems.Count == takeProfitItems.Count)
                {
                    for (var i = 0; i < stopLossItems.Count; i++)
                    {
                        var sl = stopLossItems[i];
                        var tp = takeProfitItems[i];

                        // Example: SL quantities [1, 2] against TP quantities [1, 3] fail at index
                        // 1; a NaN on either side skips that pair.
                        if (sl.Quantity != tp.Quantity && !double.IsNaN(sl.Quantity) && !double.IsNaN(tp.Quantity))
                            return error;
                    }
                }
            }

            return ValidateResult.Valid;
        }
    }
}
