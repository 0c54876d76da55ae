using TradingPlatform.BusinessLayer;
using System.Collections.Generic;
using com.dxfeed.api.candle;
using com.dxfeed.api;
using com.dxfeed.api.events;

namespace DxFeedVendor.API
{
	/// <summary>
	/// Per-symbol state: the subscription types (quote, trade, level 2, day bar) taken on one candle symbol, plus the last
	/// trade, summary and profile seen for it.
	/// </summary>
	public class DxFeedSubscriber
	{
		private readonly HashSet<DxFeedSubscribeType> DXFEED_SUBSCRIBERS;

		#region Properties
		internal CandleSymbol Symbol { get; private set; }
		internal string SymbolId { get; }
		internal IDxTradeBase LastTrade { get; private set; }
		internal IDxSummary LastSummary { get; private set; }
		internal IDxProfile LastProfile { get; private set; }
		/// <summary>
		/// The subscription counts as live while at least one subscription type is registered. The set
		/// ignores duplicate adds.
		/// </summary>
		internal bool HasSubscription { get => DXFEED_SUBSCRIBERS.Count > 0; }
		internal int Count => DXFEED_SUBSCRIBERS.Count;
		internal DxFeedLogger Logger { get; }
		public IDxSubscription OrderBookSubscription { get; internal set; }
		internal DxFeedOrderBookReconstructor OrderBookReconstructor { get; private set; }
		internal bool UseOrderBookReconstructor { get; set; }
		internal OrderSource OrderBookSource { get; set; }
		public bool IsExternalTradingHours { get; internal set; } = false;
		/// <summary>
		/// True if we already receive current ticks right from the connection and we don't need to generete this current tick manually from the current bar/candle
		/// </summary>
		public bool IsRealTimeReceived { get; internal set; } = false;
		#endregion Properties

		public DxFeedSubscriber(CandleSymbol symbol)
		{
			Symbol = symbol;
			SymbolId = symbol.ToString();
			OrderBookReconstructor = new DxFeedOrderBookReconstructor(symbol);
			DXFEED_SUBSCRIBERS = [];
			UseOrderBookReconstructor = false;
			OrderBookSource = OrderSource.EMPTY;

		}

		internal void AddSubscription(DxFeedSubscribeType type) => DXFEED_SUBSCRIBERS.Add(type);

		internal void RemoveSubscription(DxFeedSubscribeType type) => DXFEED_SUBSCRIBERS.Remove(type);

		internal bool ContainsSubscription(DxFeedSubscribeType type) => DXFEED_SUBSCRIBERS.Contains(type);

		/// <summary>
		/// Stores the summary and returns true when it is the first one or a compared field
		/// differs, so callers can skip unchanged updates. Fields not listed here never count as a
		/// change.
		/// </summary>
		internal bool Add(IDxSummary summary)
		{
			var result = LastSummary == null
				|| LastSummary.OpenInterest != summary.OpenInterest
				|| LastSummary.DayHighPrice != summary.DayHighPrice
				|| LastSummary.DayLowPrice != summary.DayLowPrice
				|| LastSummary.DayOpenPrice != summary.DayOpenPrice
				|| LastSummary.PrevDayClosePrice != summary.PrevDayClosePrice
				|| LastSummary.PrevDayClosePriceType != summary.PrevDayClosePriceType;

			LastSummary = summary;

			return result;
		}

		/// <summary>
		/// Only Change and DayVolume count. A trade that differs only in price returns false but
		/// still replaces LastTrade.
		/// </summary>
		internal bool Add(IDxTradeBase trade)
		{
			var result = LastTrade == null
				|| LastTrade.Change != trade.Change
				|| LastTrade.DayVolume != trade.DayVolume;
			LastTrade = trade;
			return result;
		}

		/// <summary>
		/// Only the price limits count as a change, though the new profile is always stored.
		/// </summary>
		internal bool Add(IDxProfile profile)
		{
			var result = LastProfile == null
				|| LastProfile.HighLimitPrice != profile.HighLimitPrice
				|| LastProfile.LowLimitPrice != profile.LowLimitPrice;
			LastProfile = profile;
			return result;
		}
	}
}
