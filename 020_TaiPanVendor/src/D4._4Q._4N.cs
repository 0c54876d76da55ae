/*
 * Caches the latest state of one TPRSymbol as a last-trade item, a quote item and a day-bar item.
 * The constructor seeds all three from the symbol's own last trade, ask, bid and day fields. After
 * that, UpdateLast, UpdateQuote and UpdateDayBar apply incoming changes; the last two return
 * whether anything changed and hand back the cached item through their out parameter. UpdateChange
 * recomputes the day bar's change figures from the last price and runs whenever the last price or
 * the close moves.
 */
using TPRAccess;
using TradingPlatform.BusinessLayer;
using TaiPanVendor.RTD.Models;
using TaiPanVendor.Settings;

namespace TaiPanVendor;

/// <summary>
/// Class used to cache symbol, last trade, full quote and day bar instances for a symbol.
/// Subscribe types are used to denote which subscription types are requested for the Symbol.
/// </summary>
partial class TaiPanSymbolItem
{
	public readonly System.Collections.Generic.List<SubscribeQuoteType> SubscribeTypes;
	public TPRSymbol Symbol { get; private set; }
	public TaiPanQuoteItem QuoteItem { get; private set; }
	public TaiPanDayBarItem DayBarItem { get; private set; }
	public TaiPanLastItem LastItem { get; private set; }

	public TaiPanSymbolItem(TPRSymbol symbol)
	{
		this.Symbol = symbol;
		SubscribeTypes = new System.Collections.Generic.List<SubscribeQuoteType>();

		// UpdateLast runs first so that LastItem exists before UpdateDayBar reaches UpdateChange.
		this.UpdateLast(this.Symbol.LastTrade);
		// The first call creates QuoteItem with the ask values and a bid of 0. The second call
		// fills only the bid side, and its bid time replaces the ask time.
		UpdateQuote(this.Symbol.LastAsk.Quote, this.Symbol.LastAsk.Volume, null, null, this.Symbol.LastAsk.Time, out var _);
		UpdateQuote(null, null, this.Symbol.LastBid.Quote, this.Symbol.LastBid.Volume, this.Symbol.LastBid.Time, out var _);
        // PrevClose is stored as the bar's Close, so Change is measured against the previous
        // session's close. The bar's time is the platform's current UTC time.
        _ = UpdateDayBar(this.Symbol.DayOpen, this.Symbol.DayHigh, this.Symbol.DayLow, this.Symbol.PrevClose, this.Symbol.DayVolume, TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow, out var dayBarItem);
	}

	public void UpdateLast(TPRQuoteTick tick)
	{
		if (this.LastItem == null)
		{
			this.LastItem = new TaiPanLastItem(this.Symbol.SymbolNo.ToString(), tick);
		}
		else
		{
			this.LastItem.Size = tick.Volume;
			// Aggressor follows the direction from the previous price: 100 then 101 gives Buy, 101
			// then 100 gives Sell, and an equal price gives None.
			if (tick.Quote > this.LastItem.Price)
			{
				this.LastItem.Aggressor = TaiPanLastItemAggressor.Buy;
			}
			else if (tick.Quote < this.LastItem.Price)
			{
				this.LastItem.Aggressor = TaiPanLastItemAggressor.Sell;
			}
			else
			{
				this.LastItem.Aggressor = TaiPanLastItemAggressor.None;
			}

			this.LastItem.Price = tick.Quote;
			this.LastItem.Time = tick.Time.ConvertTimeToUTC();
		}
		this.UpdateChange();
	}

	public bool UpdateQuote(double? ask, double? askSize, double? bid, double? bidSize, DateTime time, out TaiPanQuoteItem quoteItem)
	{
		bool changed = false;
		quoteItem = null;
		// On first use, null arguments become 0. On later calls a null argument leaves that field
		// as it was, and any supplied value counts as a change even if it equals the stored one.
		if (this.QuoteItem == null)
		{
			TaiPanQuoteItem item = new()
			{
				Ask = ask.GetValueOrDefault(),
				AskSize = askSize.GetValueOrDefault(),
				Bid = bid.GetValueOrDefault(),
				BidSize = bidSize.GetValueOrDefault(),
				Time = time
			};
			quoteItem = item;
			this.QuoteItem = item;
			changed = true;
		}
		else
		{
			if (ask.HasValue)
			{
				this.QuoteItem.Ask = ask.Value;
				changed = true;
			}
			if (askSize.HasValue)
			{
				this.QuoteItem.AskSize = askSize.Value;
				changed = true;
			}
			if (bid.HasValue)
			{
				this.QuoteItem.Bid = bid.Value;
				changed = true;
			}
			if (bidSize.HasValue)
			{
				this.QuoteItem.BidSize = bidSize.Value;
				changed = true;
			}
			if (this.QuoteItem.Time != time)
			{
				this.QuoteItem.Time = time;
				changed = true;
			}
			quoteItem = this.QuoteItem;
		}
		return changed;
	}

	public bool UpdateDayBar(double? open, double? high, double? low, double? close, double? volume, DateTime time, out TaiPanDayBarItem dayBarItem)
	{
		bool changed = false;
		dayBarItem = null;
		if (this.DayBarItem == null)
		{
			this.DayBarItem = new TaiPanDayBarItem(this.Symbol.SymbolNo.ToString(), open, high, low, close, volume, time);
			dayBarItem = this.DayBarItem;
			this.UpdateChange();
			changed = true;
		}
		else
		{
			double? current = this.DayBarItem.Open;
			// Both the value and HasValue are compared, so null versus 0 counts as a change.
			// Unlike UpdateQuote, a null argument here overwrites the stored value.
			if (current.GetValueOrDefault() != open.GetValueOrDefault()
        || current.HasValue != open.HasValue)
			{
				this.DayBarItem.Open = open;
				changed = true;
			}
			current = this.DayBarItem.High;
			if (current.GetValueOrDefault() != high.GetValueOrDefault()
        || current.HasValue != high.HasValue)
			{
				this.DayBarItem.High = high;
				changed = true;
			}
			current = this.DayBarItem.Low;
			if (current.GetValueOrDefault() != low.GetValueOrDefault()
        || current.HasValue != low.HasValue)
			{
				this.DayBarItem.Low = low;
				changed = true;
			}
			current = this.DayBarItem.Close;
			if (current.GetValueOrDefault() != close.GetValueOrDefault()
        || current.HasValue != close.HasValue)
			{
				this.DayBarItem.Close = close;
				// In this method only a new close triggers a recompute; a new last price
				// recomputes through UpdateLast.
				this.UpdateChange();
				changed = true;
			}
			current = this.DayBarItem.Volume;
			if (current.GetValueOrDefault() != volume.GetValueOrDefault()
        || current.HasValue != volume.HasValue)
			{
				this.DayBarItem.Volume = volume;
				changed = true;
			}
			if (this.DayBarItem.Time != time)
			{
				this.DayBarItem.Time = time;
				changed = true;
			}
			dayBarItem = this.DayBarItem;
		}
		return changed;
	}

	/// <summary>
	/// Change is measured against Close and divided by Close, e.g. last 105 and close 100
	/// give change 5 and percent 5*100/100 = 5. A null Close leaves the previous values in
	/// place.
	/// </summary>
	public void UpdateChange()
  {
    // A NaN last price or a missing day bar skips the update, which keeps the earlier Change
    // values.
    if (!double.IsNaN(this.LastItem.Price) 
      && this.DayBarItem != null)
    {
			double? close = this.DayBarItem.Close;
			if (close.HasValue)
			{
				this.DayBarItem.Change = this.LastItem.Price - this.DayBarItem.Close;
				this.DayBarItem.ChangePercent = this.DayBarItem.Change * 100 / close.Value;
			}
		}
	}
}
