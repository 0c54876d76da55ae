/*
 * Static helpers that append one extra setting to the end of an order settings list. Each passes
 * its orderIndex, which defaults to 0, to the new item.
 */
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;

namespace 냶;

internal class DeltaOrderSettings
{
	internal const string ReduceOnly = "Reduce-Only";

	internal const string PostOnly = "Post-Only";

	internal const string Comment = "Comment";

	internal static void AddComment(IList<SettingItem> parameters, string comment = null, int orderIndex = 0)
	{
        IList<SettingItem> list = parameters;
        // A null comment becomes an empty string, so the setting always starts with a string
        // value.
        SettingItemString obj = new SettingItemString(a.x.낧(), comment ?? string.Empty, orderIndex)
        {
            Text = loc._(a.x.낧(), null, a.x.냲())
        };
        list.Add(obj);
	}

	internal static void AddPostOnly(IList<SettingItem> parameters, bool isPostOnly = false, int orderIndex = 0)
	{
		// Boolean setting whose initial value is isPostOnly, which is false unless the caller
		// passes true.
		parameters.Add(new SettingItemBoolean(a.x.넂(), isPostOnly, orderIndex));
	}

	internal static void AddReduceOnly(IList<SettingItem> parameters, bool reduceOnly = false, int orderIndex = 0)
	{
		// Boolean setting that starts as reduceOnly, which defaults to false.
		parameters.Add(new SettingItemBoolean(a.x.냏(), reduceOnly, orderIndex));
	}
}
