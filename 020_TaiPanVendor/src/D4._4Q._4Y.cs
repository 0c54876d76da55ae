using TPRAccess;
using TradingPlatform.BusinessLayer;

namespace TaiPanVendor;

/// <summary>
/// This class is used to cache TaiPan quote requests for a call that wants the latest quote for symbol.
/// </summary>
class TaiPanQuoteItem
{
	/// <summary>
	/// Missing sides are stored as zero, so zero can mean either a real value or not yet received.
	/// </summary>
	public double Bid { get; set; }
	public double BidSize { get; set; }
	public double Ask { get; set; }
	public double AskSize { get; set; }
	public DateTime Time { get; set; }
}
