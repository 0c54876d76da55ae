using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace HyperliquidVendor.API.WS
{
    /// <summary>
    /// The order types' "Reduce Only" checkbox (Orders/Source.cs), as in the left-out Source_v2.cs, whose other helpers
    /// are not built; 냯너 reads it back when placing.
    /// </summary>
    internal static class HyperliquidOrderExtensions
    {
        internal const string ReduceOnlyLabel = "Reduce Only";

        internal static IList<SettingItem> CreateReduceOnlySetting()
        {
            return new List<SettingItem>()
            {
                new SettingItemBoolean(ReduceOnlyLabel, false)
            };
        }
    }
}
