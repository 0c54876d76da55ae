using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using WooXVendor.API;

namespace WooXVendor
{
    /// <summary>
    /// The order settings the trading vendor adds to a request (ClosePosition's reduce-only), under the names its
    /// PlaceRegularOrder reads back (WooXStrings). (src/WooXConnector/WooXTypes.cs's class of this name, in another
    /// namespace and on absent localization texts, is not built.)
    /// </summary>
    internal static class WooXOrderSettings
    {
        internal static void AddReduceOnly(IList<SettingItem> settings, bool value = false, int sortIndex = 0)
            => settings.Add(new SettingItemBoolean(WooXStrings.ReduceOnly(), value, sortIndex) { Text = loc._(WooXStrings.ReduceOnlyTitle(), null, WooXStrings.LocalizationCategory()) });
    }
}
