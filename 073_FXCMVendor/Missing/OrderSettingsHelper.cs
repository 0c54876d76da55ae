using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace Helpers
{
    /// <summary>
    /// The range order types' helper (absent): the part's own range setting, 냎.Common.AddRangeSetting, which takes
    /// the same arguments and adds the "Range" field.
    /// </summary>
    internal static class OrderSettingsHelper
    {
        internal static void ApplyRangeSettings(OrderRequestParameters parameters, IList<SettingItem> settings) => 냎.Common.AddRangeSetting(parameters, settings);
    }
}
