using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor.OrderTypes
{
    /// <summary>
    ///     Validator for the brackets
    /// </summary>
    internal static class WeltenoBracketsValidator
    {
        #region Public Methods

        /// <summary>
        ///     Validates the brackets existing in order request parameters
        /// </summary>
        /// <param name="stopLossItems">Stop loss items to validate</param>
        /// <param name="takeProfitItems">Take profit items to validate</param>
        public static ValidateResult Validate(
            List<SlTpHolder> stopLossItems,
            List<SlTpHolder> takeProfitItems)
        {
            // A null list is skipped and counts as valid.
            var result = ValidateResult.Valid;
            List<double> ticks = new();

            if (stopLossItems != null)
            {
                result = ValidateItems(stopLossItems);
                if (result.State == ValidateState.NotValid)
                    return result;
            }

            // Reset this list, because ticks for SL and TP may overlap.
            ticks.Clear();

            // Take-profit prices are checked on their own, so a take-profit price may equal a
            // stop-loss price.
            if (takeProfitItems != null)
            {
                // The result of the validation will be returned even if it failed.
                result = ValidateItems(takeProfitItems);
            }

            return result;
        }
        #endregion Public Methods

        #region Private Methods
        /// <summary>
        /// Rejects a list in which two brackets share a price; the match is exact, so 10.0 and
        /// 10.0000001 both pass.
        /// </summary>
        private static ValidateResult ValidateItems(List<SlTpHolder> items)
        {
            var result = ValidateResult.Valid;
            List<double> ticks = new();

            if (items != null)
            {
                foreach (var item in items)
                {
                    if (ticks.Contains(item.Price))
                        return ValidateResult.NotValid(loc._("Welteno prohibits setting SL/TP with the same number of ticks. Welteno will split the order into parts by itself."));

                    ticks.Add(item.Price);
                }
            }

            return result;
        }

        #endregion Private Methods
    }
}
