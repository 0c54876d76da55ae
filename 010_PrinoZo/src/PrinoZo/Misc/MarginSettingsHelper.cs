/*
 * Shares the margin rule among the order types: one method adds a boolean margin toggle, off
 * unless asked otherwise, to an order form, and the other refuses a margin request whose symbol is
 * not in the given set.
 */
using PrinoZo.Extensions;
using TradingPlatform.BusinessLayer;

namespace PrinoZo.Misc
{
    internal static class MarginSettingsHelper
    {
        internal const string IS_MARGIN = "isMargin";

        internal static void AddMarginSetting(IList<SettingItem> settings, bool isMargin = false)
        {
            settings.Add(new SettingItemBoolean(a.u.낤(), isMargin, 1000)
            {
                Text = a.u.냭()
            });
        }

        internal static ValidateResult ValidateMargin(OrderRequestParameters parameters, HashSet<string> marginPairs)
        {
            // A request for which IsMargin() is false passes whatever its symbol. A margin request
            // is matched by exact SymbolId against the set, and a miss returns the a.u.너() text
            // followed by that id.
            if (parameters.IsMargin() && !marginPairs.Contains(parameters.SymbolId))
            {
                return ValidateResult.NotValid(a.u.너() + parameters.SymbolId);
            }

            return ValidateResult.Valid;
        }
    }
}
