/*
 * Stores a bar's temporary-brick flag in the item's data under the "IsTemporaryBar" key.
 */
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorRenko.Extensions;

public static class HistoryItemExtensions
{
	public static void SetIsTemporaryBar(this IHistoryItem historyItem, bool value)
	{
		historyItem.SetData("IsTemporaryBar", value);
	}
}
