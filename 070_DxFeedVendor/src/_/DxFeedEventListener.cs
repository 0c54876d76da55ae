/*
 * Adapts the dxFeed listener callbacks for quotes, trades, extended-hours trades, summaries and
 * profiles into plain delegates: each callback walks its event buffer and hands every event to the
 * matching handler field. Quotes are handed off on a pool task so the feed callback returns at
 * once; the other kinds run on the caller's thread in buffer order.
 */
using TradingPlatform.BusinessLayer;
using com.dxfeed.api;
using com.dxfeed.api.candle;
using com.dxfeed.api.data;
using com.dxfeed.api.events;
using com.dxfeed.api.events.market;

namespace 냡
{
	internal class DxFeedEventListener : IDxQuoteListener, IDxEventListener, IDxTradeListener, IDxSummaryListener, IDxTradeETHListener, IDxProfileListener
	{
		#region Handlers

		/// <summary>
		/// Handlers are optional; while a field is null, events of that kind are read and dropped.
		/// </summary>
		public Action<IDxTradeBase> OnTradeHandler;
		public Action<IDxTradeBase> OnTradeEthHandler;
		public Action<IDxSummary> OnSummaryHandler;
		public Action<IDxQuote> OnQuoteHandler;
		public Action<IDxProfile> OnProfileHandler;

		#endregion Handlers

		#region Event Listeners

		public void OnSummary<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxSummary
		{
			foreach (var item in buf)
				OnSummaryHandler?.Invoke(item);
		}

		public void OnQuote<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxQuote
		{
			Task.Factory.StartNew(() =>
			{
				foreach (var item in buf)
					OnQuoteHandler?.Invoke(item);
			});
		}

		public void OnTrade<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxTrade
		{
			foreach (var item in buf)
				OnTradeHandler?.Invoke(item);
		}

		public void OnTradeETH<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxTradeETH
		{
			foreach (var item in buf)
				OnTradeEthHandler?.Invoke(item);
		}

		public void OnProfile<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxProfile
		{
			foreach (var item in buf)
				OnProfileHandler?.Invoke(item);
		}

		#endregion Event Listeners
	}
}
