/*
 * Holds a position with its previous and current PnL, both NaN until first assigned, plus an
 * identifier and last-update time.
 */
using TradingPlatform.BusinessLayer;

namespace TorbeNia
{
	internal class PositionPnlCacheItem
	{
		public double PrevPnl { get; set; }
		public double CurrentPnl { get; set; }
		public Position Position { get; set; }

		public string UniquieId { get; internal set; }
		public DateTime LastUpdatedTime { get; internal set; }

		public PositionPnlCacheItem()
		{
			this.PrevPnl = double.NaN;
			this.CurrentPnl = double.NaN;
		}
	}
}
