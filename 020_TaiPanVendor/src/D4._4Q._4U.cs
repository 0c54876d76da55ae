/*
 * TaiPanLastItem holds a symbol's last trade. The constructor sets Aggressor to NotSet because
 * there is no earlier price to compare against, and UpdateLast then changes the fields in place.
 */
using TPRAccess;
using TradingPlatform.BusinessLayer;
using TaiPanVendor.RTD.Models;

namespace TaiPanVendor;

class TaiPanLastItem
{
  public string SymbolId { get; private set; }
	public double Price { get; set; }
	public double Size { get; set; }
	public TaiPanLastItemAggressor Aggressor { get; set; }
	public DateTime Time { get; set; }

	public TaiPanLastItem(string symbolId, TPRQuoteTick tick)
    {
        this.SymbolId = symbolId;
        this.Price = tick.Quote;
        this.Size = tick.Volume;
        this.Aggressor = TaiPanLastItemAggressor.NotSet;
        this.Time = tick.Time.ConvertTimeToUTC();
    }
}
