using TPRAccess;

namespace TaiPanVendor;

/// <summary>The updates of a subscribed symbol's cached day bar that the push feed (TaiPanConnection) makes.</summary>
partial class TaiPanSymbolItem
{
	/// <summary>
	/// A trade: it becomes the last trade (with its inferred aggressor) and moves the day's open (first trade), high,
	/// low and volume; Close keeps the previous close that Change is measured against.
	/// </summary>
	public void UpdateDayBarItemByTick(TPRQuoteTick tick)
	{
		UpdateLast(tick);
		var open = DayBarItem?.Open ?? tick.Quote;
		var high = Math.Max(DayBarItem?.High ?? tick.Quote, tick.Quote);
		var low = Math.Min(DayBarItem?.Low ?? tick.Quote, tick.Quote);
		var volume = (DayBarItem?.Volume ?? 0) + tick.Volume;
		UpdateDayBar(open, high, low, DayBarItem?.Close, volume, tick.Time.ConvertTimeToUTC(), out _);
	}

	/// <summary>
	/// A correction: a corrected trade price becomes the last price and widens the day's range, a cancelled trade takes
	/// its volume off the day, a corrected best bid or ask goes into the quote. True when the day bar changed.
	/// </summary>
	public bool UpdateDayBarItemByCorrection(double? tradeQuote, double? bidQuote, double? askQuote, double? cancelledTradeQuote, double tradeVolume, DateTime time, out TaiPanDayBarItem dayBarItem)
	{
		if (bidQuote.HasValue || askQuote.HasValue)
			UpdateQuote(askQuote, null, bidQuote, null, time, out _);

		var open = DayBarItem?.Open;
		var high = DayBarItem?.High;
		var low = DayBarItem?.Low;
		var volume = DayBarItem?.Volume;
		if (tradeQuote.HasValue)
		{
			LastItem.Price = tradeQuote.Value;
			high = Math.Max(high ?? tradeQuote.Value, tradeQuote.Value);
			low = Math.Min(low ?? tradeQuote.Value, tradeQuote.Value);
		}
		if (cancelledTradeQuote.HasValue && volume.HasValue)
			volume = Math.Max(0, volume.Value - tradeVolume);

		if (!tradeQuote.HasValue && !cancelledTradeQuote.HasValue)
		{
			dayBarItem = DayBarItem;
			return false;
		}
		return UpdateDayBar(open ?? tradeQuote, high, low, DayBarItem?.Close, volume, time, out dayBarItem);
	}
}
