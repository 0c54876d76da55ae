/*
 * Holds per-instrument subscription state: the set of subscribed channels, the last quote, and
 * stats, open interest, greeks and IV taken from tickers. Update decides whether a new ticker
 * differs from what is stored.
 */
using System.Collections.Generic;
using Quote = DeribitVendor.Entities.QuoteMessage;

namespace TradingPlatform.VendorAPI.Deribit
{
	internal class SymbolSubscription
	{
		public HashSet<string> ChannelSubs { get; private set; }
		public bool HasSubscriptions => ChannelSubs.Count > 0;
		public Quote LastQuote { get; set; }
		public TickerStats DayBar { get; private set; }
		public decimal OpenInterest { get; private set; }
		public OptionGreeks Greeks { get; set; }
		public double IV { get; private set; }
		public decimal UnderlyingPrice { get; set; }
		public bool IsUsedForSynthetic { get; internal set; }
		public bool IsTickerSelfSubscribed { get; internal set; }

		public SymbolSubscription()
		{
			ChannelSubs = new HashSet<string>();
		}

		/// <summary>
		/// Returns true for the first ticker or when any 24h stat or the open interest differs.
		/// Greeks and IV are compared only when the ticker carries greeks and the stats matched, so
		/// a ticker without greeks is judged on stats and open interest alone. The stored values
		/// are replaced on every call, whatever the result.
		/// </summary>
		internal bool Update(TickerNotification ticker)
		{
			var changed = DayBar == null
				|| DayBar.High24 != ticker.Stats.High24
				|| DayBar.Low24 != ticker.Stats.Low24
				|| DayBar.Volume24 != ticker.Stats.Volume24
				|| DayBar.PriceChange != ticker.Stats.PriceChange
				|| OpenInterest != ticker.OpenInterest;

			if (ticker.Greeks != null && !changed) {
				changed = Greeks == null
					|| Greeks.Delta != ticker.Greeks?.Delta
					|| Greeks.Gamma != ticker.Greeks?.Gamma
					|| Greeks.Rho != ticker.Greeks?.Rho
					|| Greeks.Theta != ticker.Greeks?.Theta
					|| Greeks.Vega != ticker.Greeks?.Vega
					|| IV != ticker.DefaultIV;
			}

			DayBar = ticker.Stats;
			OpenInterest = ticker.OpenInterest;
			Greeks = ticker.Greeks;
			IV = ticker.DefaultIV;
			return changed;
		}
	}
}
