/*
 * Adds shared settings to an order type's settings list. One call adds a market-range toggle with
 * a tick count. The other adds a comment field.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace miriNexV20Vendor.OrderTypes;

internal class miriNexOrderTypeHelper
{
    /// <summary>
    /// Settings are identified by these key strings, so any code that reads the settings must use
    /// the same values.
    /// </summary>
    public const string USE_MARKET_RANGE = "useMarketRange";
    public const string MARKET_RANGE = "marketRange";
    public const string COMMENT = "Comment";

    internal static void AddMarketRange(IList<SettingItem> settings)
    {
        settings.Add(new SettingItemBoolean(USE_MARKET_RANGE, false) { Text = loc._("Market range") });
        // The tick count defaults to 0, cannot go below 0, and is enabled only while the
        // useMarketRange boolean is true.
        settings.Add(new SettingItemInteger(MARKET_RANGE, 0)
        {
            Text = loc._("Ticks"),
            Minimum = 0,
            Relation = new SettingItemRelationEnability(USE_MARKET_RANGE, true)
        });
    }

    internal static void AddComment(IList<SettingItem> settings)
    {
        settings.Add(new SettingItemString(COMMENT, string.Empty, 10) { Text = loc._(COMMENT) });
    }
}
