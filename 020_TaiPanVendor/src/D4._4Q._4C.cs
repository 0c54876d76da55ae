/*
 * TaiPanDayBarItem holds one symbol's day open, high, low, close and volume as nullable values,
 * where null means no value. The constructor leaves Change and ChangePercent unset, and
 * TaiPanSymbolItem.UpdateChange fills them in later.
 */
using TPRAccess;
using TradingPlatform.BusinessLayer;
using TaiPanVendor.RTD.Models;

namespace TaiPanVendor;

class TaiPanDayBarItem
{
	public string SymbolId { get; set; }
	public double? Open { get; set; }
	public double? High { get; set; }
	public double? Low { get; set; }
	public double? Close { get; set; }
	public double? Volume { get; set; }
	public double? Change { get; set; }
	public double? ChangePercent { get; set; }
	public DateTime Time { get; set; }

	public TaiPanDayBarItem(string symbolId, double? open, double? high, double? low, double? close, double? volume, DateTime time)
	{
		this.SymbolId = symbolId;
		this.Open = open;
		this.High = high;
		this.Low = low;
		this.Close = close;
		this.Volume = volume;
		this.Time = time;
	}
}
