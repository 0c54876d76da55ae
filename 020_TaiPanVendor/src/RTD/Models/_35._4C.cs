/*
 * TaiPanOrderBook is an order-book snapshot for one symbol. The asks and bids arrays are stored as
 * passed, without copying, and the time is kept as given, with no conversion.
 */
using TaiPanVendor.RTD.Models;

namespace TaiPanVendor.RTD.Models;

public class TaiPanOrderBook
{
	public string SymbolId { get; private set; }
	public TaiPanOrderBookItem[] Asks { get; private set; }
	public TaiPanOrderBookItem[] Bids { get; private set; }
	public DateTime Time { get; private set; }

	public TaiPanOrderBook(string symbolId, TaiPanOrderBookItem[] asks, TaiPanOrderBookItem[] bids, DateTime utcTime)
	{
		this.SymbolId = symbolId;
		this.Asks = asks;
		this.Bids = bids;
		this.Time = utcTime;
	}
}
